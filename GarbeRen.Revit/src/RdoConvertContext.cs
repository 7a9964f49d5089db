using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Per-copy intermediate state shared by the stages of the design-option convert pipeline.
/// Each stage reads the fields it needs and writes back the fields it produces.
/// </summary>
public class RdoConvertContext
{
    /// <summary>
    /// All six sub-states are created here, so a stage can read any of them without a null check.
    /// The setters still let a stage swap in a whole new sub-state.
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

    /// <summary>User-selected inputs.</summary>
    public ConversionInputs Inputs { get; set; }
    /// <summary>Source-doc model element collection state.</summary>
    public ModelCollectionState ModelCollection { get; set; }
    /// <summary>Source-doc detail collection state.</summary>
    public DetailCollectionState DetailCollection { get; set; }
    /// <summary>Transformation parameters used to place the copy.</summary>
    public TransformState Transform { get; set; }
    /// <summary>Scope box and reference plane state.</summary>
    public ScopeBoxState ScopeBox { get; set; }
    /// <summary>State used during the copy stage.</summary>
    public CopyState Copy { get; set; }
}
