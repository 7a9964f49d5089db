/*
 * Caches detail-collection results for a conversion run: element id lists keyed by a string per
 * view, ids seen across views, view string sets, and plan and elevation view lists.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	/// <summary>
	/// State object holding detail collection cache state
	/// </summary>
	public class DetailCollectionState
	{
		public Dictionary<string, List<ElementId>> PerViewDetailIds { get; set; }
		public HashSet<ElementId> SeenAcrossViews { get; set; }
		public HashSet<ElementId> EligibleSet { get; set; }
		public HashSet<string> ViewsNeedingReexpose { get; set; }
		public HashSet<string> DoSpecificViewUniqueIds { get; set; }
		public List<View> PlanViews { get; set; }
		public List<View> ElevationViews { get; set; }

		/// <summary>
		/// EligibleSet, PlanViews and ElevationViews stay null until a caller assigns them.
		/// </summary>
		public DetailCollectionState()
		{
			PerViewDetailIds = new Dictionary<string, List<ElementId>>();
			SeenAcrossViews = new HashSet<ElementId>();
			ViewsNeedingReexpose = new HashSet<string>();
			DoSpecificViewUniqueIds = new HashSet<string>();
		}
	}
}
