/*
 * One find-and-replace pair of strings; no matching logic lives here.
 */
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.DTOs;

public class FindReplaceDto
{
    public string Find { get; set; }
    public string Replace { get; set; }
}
