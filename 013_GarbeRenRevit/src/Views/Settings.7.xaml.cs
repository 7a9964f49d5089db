namespace GarbeRen.Revit.Views;

public partial class Settings
{
}
