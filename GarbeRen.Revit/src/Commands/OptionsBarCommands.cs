using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// The scope box preview's Restore Model bar: taken down when the preview ends (restored, or its
/// document closed).
/// </summary>
public class ShowRestoreModelBarCommand
{
    public void HideOptBar()
    {
        Logger.LogInfo(nameof(ShowRestoreModelBarCommand) + "." + nameof(HideOptBar));
        RibbonController.HideOptionsBar();
    }
}

/// <summary>
/// The scope box partial preview's bar, where the views to solve are picked; taken down once the
/// partial preview has been solved.
/// </summary>
public class ShowSolveInPlacePartialBarCommand
{
    public void HideOptBar()
    {
        Logger.LogInfo(nameof(ShowSolveInPlacePartialBarCommand) + "." + nameof(HideOptBar));
        RibbonController.HideOptionsBar();
    }

    public Views.SolveInPlacePartialView ShowOptBar(UIApplication ui, Document doc, string lspecfile)
    {
        Logger.LogInfo(nameof(ShowSolveInPlacePartialBarCommand) + "." + nameof(ShowOptBar));
        var bar = new Views.SolveInPlacePartialView(ui, doc, lspecfile);
        RibbonController.ShowOptionsBar(bar);
        return bar;
    }
}
