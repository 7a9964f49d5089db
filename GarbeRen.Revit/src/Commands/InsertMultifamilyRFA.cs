/*
 * Loads the MultiFam(GarbeRen) annotation family into the active document from a Resources folder
 * beside the add-in, unless a family with that exact name is already there. It then tells the user
 * how the family is used. Unlike the sibling commands, only the lookup and load are guarded. Their
 * errors are shown through the logger's error dialog, logged and swallowed, so the command returns
 * Succeeded whenever it reaches its end, even when the .rfa file is missing or loading fails.
 */
namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
[Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
public class InsertMultifamilyRFA : Autodesk.Revit.UI.IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
        Logger.LogEvent("Solve - Insert Multifamily Family");

        Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
        Autodesk.Revit.ApplicationServices.Application app = commandData.Application.Application;
        Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

        System.Reflection.Assembly dllAssembly = System.Reflection.Assembly.GetExecutingAssembly();
        System.IO.FileInfo fileInfo = new(dllAssembly.Location);
        // The family is looked up one folder above the assembly's folder: an assembly in X\bin
        // gives X\Resources\MultiFam(GarbeRen).rfa.
        string assemblyFile = System.IO.Path.Combine(fileInfo.Directory.Parent.FullName, @"Resources\MultiFam(GarbeRen).rfa");

        // When the file is absent nothing is loaded, and the error box in the else branch is shown
        // instead.
        if (System.IO.File.Exists(assemblyFile))
        {
            try
            {
                // Collects every Family element in the document and keeps those whose Name equals
                // the text exactly; the comparison is case-sensitive, so a renamed or differently
                // cased copy does not count.
                Autodesk.Revit.DB.FilteredElementCollector multiFamFilter = new(doc);
                multiFamFilter.OfClass(typeof(Autodesk.Revit.DB.Family));

                var fams = multiFamFilter.Select((Autodesk.Revit.DB.Element fam) => (Autodesk.Revit.DB.Family)fam)
                    .Where((Autodesk.Revit.DB.Family fam) => fam.Name == "MultiFam(GarbeRen)");
                // Any match, one or several, skips the load; Count() walks the whole filtered
                // sequence to decide.
                if (fams.Count() < 1)
                {
                    // LoadFamily changes the document, and the Manual transaction mode means this
                    // command must start its own transaction. If LoadFamily throws, leaving the
                    // using block disposes the uncommitted transaction, which rolls it back.
                    using (Autodesk.Revit.DB.Transaction loadTransaction = new(doc, "Load GarbeRen MultiFam Family"))
                    {
                        loadTransaction.Start();
                        doc.LoadFamily(assemblyFile);
                        loadTransaction.Commit();
                    }
                }

                // Shown both when the family was just loaded and when it was already present.
                System.Windows.MessageBox.Show("Annotation family 'MultiFam(GarbeRen)' has been loaded. Use this family to designate exterior corner locations for GarbeRen to know the location for the unit in the assembly.", "Multi-Family Family Loaded", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                // Reports the failure to the user and logs it; control then falls through to
                // return Succeeded.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading Multi-Family Family");
                Logger.LogError("Execute", ex);
            }
        }
        else
        {
            System.Windows.MessageBox.Show("Unable to locate 'MultiFam(GarbeRen).rfa' file.", "Error Loading MultiFam Family", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }

        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
