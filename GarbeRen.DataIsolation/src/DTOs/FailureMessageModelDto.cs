/*
 * Flattened failure record: severity, default resolution and description as text, plus failing and
 * additional element ids held as 64-bit numbers.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class FailureMessageModelDto
{
    public string Severity { get; set; }
    public string DefaultResolution { get; set; }
    public string Description { get; set; }
    /// <summary>
    /// Both id lists start empty rather than null, so callers can add ids directly.
    /// </summary>
    public IList<long> FailingElementIds { get; set; } = new List<long>();
    public IList<long> AdditionalElementIds { get; set; } = new List<long>();
}
