using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	/// <summary>
	/// State object holding scope box and reference plane state
	/// </summary>
	public class ScopeBoxState
	{
		public Element ScopeBoxElem { get; set; }
		public ElementId NewScopeBoxId { get; set; }
		/// <summary>
		/// The From planes and the DestTo planes are kept as separate pairs; nothing here creates
		/// any of them.
		/// </summary>
		public ReferencePlane FromPlane1 { get; set; }
		public ReferencePlane FromPlane2 { get; set; }
		public ReferencePlane DestToPlane1 { get; set; }
		public ReferencePlane DestToPlane2 { get; set; }
	}
}
