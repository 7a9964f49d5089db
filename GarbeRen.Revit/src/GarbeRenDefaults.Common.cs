namespace GarbeRen.Revit
{
    /// <summary>
    /// The solved-output names and label distances that GarbeRen.Common.GarbeRenDefaults (008) holds
    /// for both add-ins; the Revit add-in reads them through its own GarbeRenDefaults.
    /// </summary>
    public static partial class GarbeRenDefaults
    {
        public const string SolvedCategory = global::GarbeRen.Common.GarbeRenDefaults.SolvedCategory;
        public const string SolvedExtension = global::GarbeRen.Common.GarbeRenDefaults.SolvedExtension;
        public const string OptionSetsCategory = global::GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory;
        public const string OptionSetsXrayCategory = global::GarbeRen.Common.GarbeRenDefaults.OptionSetsXrayCategory;
        public const string OptionSetsQCCategory = global::GarbeRen.Common.GarbeRenDefaults.OptionSetsQCCategory;
        public const double CenterLabelMaxObjectExtents = global::GarbeRen.Common.GarbeRenDefaults.CenterLabelMaxObjectExtents;
        public const double GroupLabelsMaxObjectDistance = global::GarbeRen.Common.GarbeRenDefaults.GroupLabelsMaxObjectDistance;
    }
}
