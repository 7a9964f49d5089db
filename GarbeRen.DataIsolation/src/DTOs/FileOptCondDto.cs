/*
 * Named condition with a rule string, optionally linked to the file option it belongs to.
 */
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.DTOs;

public class FileOptCondDto
{
    public FileOptDto? FileOpt { get; set; }
    public string Rule { get; set; }
    public string Name { get; set; }
}
