/*
 * Wraps a single file path string so other records can refer to a file.
 */
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.DTOs;

public class FileModelDto
{
    public string FilePath { get; set; }
}
