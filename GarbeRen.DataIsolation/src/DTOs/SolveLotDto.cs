/*
 * Describes one solve job: job identity strings, export and processing flags, output name and
 * location, DWF, DWFx and PDF output strings, the source file, chosen option strings and project
 * detail files. Options starts as an empty list and ProjectDetailsFiles as an empty observable
 * collection.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GarbeRen.DataIsolation.DTOs
{
	public class SolveLotDto
	{
		public string JobId { get; set; }
		public string JobName { get; set; }
		public string JobNumber { get; set; }
		public string JobType { get; set; }
		public bool ExportFBX { get; set; }
		public bool ExportIFC { get; set; }
		public bool ExportXray { get; set; }
		public bool CloudModel { get; set; }
		public bool Mirror { get; set; }
		public bool CollectDetails { get; set; }
		public bool IsRevitProject { get; set; }
		public string OutputName { get; set; }
		public string OutputLocation { get; set; }
		public string OutputDWF { get; set; }
		public string OutputDWFx { get; set; }
		public string OutputPDF { get; set; }
		public string GarbeRenFile { get; set; }
		public List<string> Options { get; set; } = new();
		public ObservableCollection<ProjectDetailsFileDto> ProjectDetailsFiles { get; set; } = new();
	}
}
