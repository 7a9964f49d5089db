using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	/// <summary>
	/// State object holding coordinate transformation and positioning state
	/// </summary>
	public class TransformState
	{
		public Element TemplateScopeBox { get; set; }
		public XYZ XyzTo { get; set; }
		public XYZ QuadrantSlot { get; set; }
		public XYZ Translation { get; set; }
		public XYZ SourceCentroid { get; set; }
		public Transform CopyTransform { get; set; }
		public List<ElementId> PreCollectedDestDoIds { get; set; }

		/// <summary>Target design option in the destination, if any.</summary>
		public DesignOption TargetOptInDestEarly { get; set; }

		/// <summary>
		/// Only PreCollectedDestDoIds starts filled in, as an empty list; every other member stays
		/// null until assigned.
		/// </summary>
		public TransformState()
		{
			PreCollectedDestDoIds = new List<ElementId>();
		}
	}
}
