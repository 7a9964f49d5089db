/*
 * One lot sheet: a sort key, its file, a layout name and a rule, all as text.
 */
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.DataIsolation.DTOs;

public class LotSheetDto
{
    public string Sort { get; set; }
    public FileModelDto FileModel { get; set; }
    public string Layout { get; set; }
    public string Rule { get; set; }

}
