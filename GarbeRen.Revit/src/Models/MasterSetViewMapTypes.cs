namespace GarbeRen.Revit.Models
{
    // The value lists of a master-set view map row. Each is stored as its integer, and
    // CreateSolvedRevitLinkViewsService reads the integers back with the meanings given below.

    /// <summary>Which source views a mapping applies to: 1 views that are not sheets, 2 sheets.</summary>
    public enum MasterSetViewMapSourceViewType
    {
        View = 1,
        Sheet = 2
    }

    /// <summary>
    /// Where a mapped value comes from: 1 a built-in parameter of the source view, 2 a value of the
    /// option set, 3 the text typed in, 4 the view type's name.
    /// </summary>
    public enum MasterSetViewMapSourceValueType
    {
        BuiltInParameter = 1,
        OptionSetValue = 2,
        Text = 3,
        ViewType = 4
    }

    /// <summary>Which value of the option set is taken: 1 its code, 2 its name, 3 its description.</summary>
    public enum OptionSetValueType
    {
        Code = 1,
        Name = 2,
        Description = 3
    }
}
