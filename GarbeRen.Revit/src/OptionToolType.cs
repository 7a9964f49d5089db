namespace GarbeRen.Revit
{
    /// <summary>
    /// Kind of option tool an OptionTool row of the option browser stands for.
    /// </summary>
    public enum OptionToolType
    {
        ObjectOption = 1,
        PropertyOption = 2,
        TextOption = 3,
        TransformOption,
        ScopeBoxOption,
        GlobalParameterOption,
        ExtOpeningAutoDim,
        WorksetOption,
        IntAutoDimLine,
        IntAutoDimWallOverride,
        LinkedFileOption
    }
}
