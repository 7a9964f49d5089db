/*
 * Summary of a lot job: output name and location, which of DWF, DWFx and PDF to produce, the
 * project detail files and the chosen options.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.ObjectModel;

namespace GarbeRen.DataIsolation.DTOs;

public class LotJobSummaryDto
{
    public string OutputName { get; set; }
    public string OutputLocation { get; set; }
    public bool OutputDWF { get; set; }
    public bool OutputDWFx { get; set; }
    public bool OutputPDF { get; set; }
    /// <summary>
    /// Both collections start empty, never null unless replaced.
    /// </summary>
    public ObservableCollection<ProjectDetailsFileDto> ProjectDetailsSummary { get; set; } = [];
    public ObservableCollection<OptSelDto> SelectedOptions { get; set; } = [];
}
