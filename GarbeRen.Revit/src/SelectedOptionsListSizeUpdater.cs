/*
 * Revit updater that, for each added element it is handed, sets "Selected Options List" family
 * instances to 2 columns by 5 rows and sets ShowName to 1. Revit calls Execute with the change
 * data and reads the Get methods to identify and describe it. Errors are logged, not rethrown.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit
{
    internal class SelectedOptionsListSizeUpdater : IUpdater
    {
        private readonly UpdaterId _updaterId;
        private const int DefaultColumns = 2;
        private const int DefaultRows = 5;

        public SelectedOptionsListSizeUpdater(AddInId addInId)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListSizeUpdater)}.New");
            // The fixed GUID pairs with the add-in id, so every instance of this updater has the
            // same identity.
            _updaterId = new UpdaterId(addInId, new System.Guid("090d2a4e-de49-4cda-ae5b-1fcb03cc75d2"));
        }

        public void Execute(UpdaterData data)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListSizeUpdater)}.{nameof(Execute)}");
            try
            {
                Document doc = data.GetDocument();
                foreach (ElementId id in data.GetAddedElementIds())
                {
                    // Skips elements that are not family instances or have no type, so the family
                    // name check can read Symbol.
                    if (doc.GetElement(id) is not FamilyInstance fi || fi.Symbol is null)
                    {
                        continue;
                    }
                    if (fi.Symbol.Family.Name != "Selected Options List")
                    {
                        continue;
                    }

                    // A missing parameter yields null and is skipped, so the other parameters are
                    // still set.
                    fi.LookupParameter("Number Of Columns")?.Set(DefaultColumns);
                    fi.LookupParameter("Number Of Rows")?.Set(DefaultRows);
                    fi.LookupParameter("ShowName")?.Set(1);
                    Logger.LogInfo($"{nameof(SelectedOptionsListSizeUpdater)}.{nameof(Execute)}: compacted placed table {fi.Id} to {DefaultColumns} cols x {DefaultRows} rows");
                }
            }
            catch (System.Exception ex)
            {
                // One exception ends the loop, so later added elements in the same change stay
                // unchanged.
                Logger.LogWarning(ex);
            }
        }

        public UpdaterId GetUpdaterId()
        {
            return _updaterId;
        }

        public string GetUpdaterName()
        {
            return "Selected Options List Size Updater";
        }

        public string GetAdditionalInformation()
        {
            return "Compacts a Selected Options List table to a small default size when it is first placed.";
        }

        public ChangePriority GetChangePriority()
        {
            return ChangePriority.Views;
        }
    }
}
