/*
 * Holds one sheet's number, name and set membership, and builds the label shown for it; a new
 * instance has empty strings and counts as in the set.
 */
namespace GarbeRen.Revit.Models;

public class SheetChoice
{
    string _SheetNumber;
    string _SheetName;
    bool _IsInSet;
    public SheetChoice()
    {
        SheetNumber = string.Empty;
        SheetName = string.Empty;
        IsInSet = true;
    }
    public string SheetNumber
    {
        get => _SheetNumber;
        set => _SheetNumber = value;
    }
    public string SheetName
    {
        get => _SheetName;
        set => _SheetName = value;
    }
    public bool IsInSet
    {
        get => _IsInSet;
        set => _IsInSet = value;
    }
    public string DisplayText
    {
        get
        {
            // The name part is added only when the name has visible characters, and the note only
            // when out of the set: number A101, name Plan, not in set gives "A101 - Plan  (not in
            // this set)".
            string label = SheetNumber;
            if (!string.IsNullOrWhiteSpace(SheetName))
                label += $" - {SheetName}";
            if (!IsInSet)
                label += "  (not in this set)";
            return label;
        }
    }
}
