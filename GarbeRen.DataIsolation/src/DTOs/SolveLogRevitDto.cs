/*
 * Records one Revit solve run: its type, set only through the constructor, the user, start and
 * finish times, file names, selected options, export and step flags, failure lists and option set
 * name. Nothing here derives SolveTime or Elapsed from the start and finish times.
 */
using System;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class SolveLogRevitDto
	{
		public string SolveType { get;set;}
		public bool Failed { get; set; }
		public string User { get; set; }
		public DateTime StartTime { get; set; }
		public DateTime FinishTime { get; set; }
		public double SolveTime { get; set; }
		/// <summary>
		/// Nullable so it can stay unset, unlike StartTime and FinishTime, which default to
		/// DateTime.MinValue.
		/// </summary>
		public TimeSpan? Elapsed { get; set; }
		public string ProjectFileName { get; set; }
		public string SolvedFilePath { get; set; }
		public IList<OptSelDto> SelectedOptions { get; set; } = new List<OptSelDto>();

		public bool ExportFBX { get; set; }
		public bool ExportIFC { get; set; }
		public bool ExportXray { get; set; }
		public bool Mirror { get; set; }
		public bool ExecuteRoutines { get; set; }
		public bool CollectDetails { get; set; }
		public bool ExportPDF { get; set; }

		/// <summary>
		/// Revit and GarbeRen failure messages are kept in separate lists, and both start empty.
		/// </summary>
		public IList<FailureMessageModelDto> RevitFailureMessages { get; set; } = new List<FailureMessageModelDto>();
		public IList<FailureMessageDto> GarbeRenFailureMessages { get; set; } = new List<FailureMessageDto>();
		public string OptionSet { get; set; }

		public SolveLogRevitDto(string solveType)
		{
			SolveType = solveType;
		}
	}
}
