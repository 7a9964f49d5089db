namespace GarbeRen.Common.Utilities
{
    /// <summary>
    /// How new option codes are made when option sets are added in bulk. Stored by name. The
    /// callers name it from GarbeRen.Common.Utilities (EditOptionsPanel spells the namespace out).
    /// </summary>
    public enum EnumAutoGenerateCode
    {
        Abbreviation,
        OptionNumber,
        Manual
    }
}
