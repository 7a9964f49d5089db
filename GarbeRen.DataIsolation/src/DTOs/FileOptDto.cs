/*
 * File option: an optional file, an identifier, a rule, a refresh override flag and its named
 * conditions.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class FileOptDto
{
    public FileModelDto? FileModel { get; set; }
    public string GUID { get; set; }
    public bool RefreshOverrideSetting { get; set; }
    public string Rule { get; set; }
    /// <summary>
    /// Starts empty, so the list is never null unless a caller replaces it.
    /// </summary>
    public List<FileOptCondDto> Conditions { get; set; } = [];
}
