/*
 * Joins rule parts into a rule string, and builds an OptRuleDto from a rule string read against an
 * XDocument.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptRuleDao
{
	string GetRuleString(IList<RulePartDto> Parts);
	OptRuleDto GetOptRule(XDocument xdoc, string newRule);
}
