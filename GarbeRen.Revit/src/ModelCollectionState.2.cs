/*
 * Holds collected element ids split into design option and main model lists, which start empty,
 * plus a source bounding box left null until assigned.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	/// <summary>
	/// State object holding model collection caches
	/// </summary>
	public class ModelCollectionState
	{
		public List<ElementId> DesignOptionElemIds { get; set; }
		public List<ElementId> MainModelElemIds { get; set; }
		public BoundingBoxXYZ SourceBb { get; set; }

		public ModelCollectionState()
		{
			DesignOptionElemIds = new List<ElementId>();
			MainModelElemIds = new List<ElementId>();
		}
	}
}
