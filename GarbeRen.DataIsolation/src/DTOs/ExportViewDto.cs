/*
 * Carries only the name of a source view that is to be exported.
 */
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.DTOs;

public class ExportViewDto
{
    public string SourceViewName { get; set; }
}
