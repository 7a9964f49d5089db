/*
 * Bundles conversion inputs with model, detail, transform, scope box and copy state, so one object
 * carries all of them.
 */
namespace GarbeRen.Revit
{
	/// <summary>
	/// Execution context holding conversion inputs and state
	/// </summary>
	public class RdoConvertContext
	{
		public ConversionInputs Inputs { get; set; }
		public ModelCollectionState ModelCollection { get; set; }
		public DetailCollectionState DetailCollection { get; set; }
		public TransformState Transform { get; set; }
		public ScopeBoxState ScopeBox { get; set; }
		public CopyState Copy { get; set; }

		/// <summary>
		/// Creates each section here, so none is null unless a caller sets it to null.
		/// </summary>
		public RdoConvertContext()
		{
			Inputs = new ConversionInputs();
			ModelCollection = new ModelCollectionState();
			DetailCollection = new DetailCollectionState();
			Transform = new TransformState();
			ScopeBox = new ScopeBoxState();
			Copy = new CopyState();
		}
	}
}
