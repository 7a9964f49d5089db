/*
 * Two enums that list macro levels and the on or off options for document macros.
 */
namespace Autodesk.Revit.DB.Macros
{
    public enum MacroLevel
    {
        /// <summary>
        /// Numbering starts at 1, so default(MacroLevel), which is 0, has no named member.
        /// </summary>
        Application = 1,
        Document = 2,
    }
    public enum DocumentMacroOptions
    {
        EnableMacros = 0,
        DisableMacros = 1
    }
}
