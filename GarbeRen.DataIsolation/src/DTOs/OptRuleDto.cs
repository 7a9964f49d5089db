/*
 * Ordered rule parts, exposed as a public field that starts empty.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptRuleDto
{
    public List<RulePartDto> Parts = [];
}
