/*
 * Resets newly placed "Selected Options List" family instances to a small default table size
 * through Revit's dynamic update framework. Revit calls Execute with the ids added in a
 * transaction, and each family instance of that family gets fixed column, row and ShowName values.
 * Exceptions are logged as warnings, so a failure stops the remaining elements without aborting
 * the user's change.
 */
using System;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    internal class SelectedOptionsListSizeUpdater : IUpdater
    {
        private readonly UpdaterId _updaterId;

        private const int DefaultColumns = 2;
        private const int DefaultRows = 5;

        public SelectedOptionsListSizeUpdater(AddInId addInId)
        {
            Logger.LogDebug(string.Format("{0}.New", nameof(SelectedOptionsListSizeUpdater)));
            // Revit identifies this updater by the add-in id plus this fixed GUID, so it must stay
            // unchanged for registrations and triggers to keep matching.
            _updaterId = new UpdaterId(addInId, new Guid("090d2a4e-de49-4cda-ae5b-1fcb03cc75d2"));
        }

        public void Execute(UpdaterData data)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(SelectedOptionsListSizeUpdater), nameof(Execute)));

            try
            {
                var doc = data.GetDocument();
                foreach (var id in data.GetAddedElementIds())
                {
                    var fi = doc.GetElement(id) as FamilyInstance;
                    if (fi == null || fi.Symbol == null) continue;
                    if (fi.Symbol.Family.Name != "Selected Options List") continue;

                    // A missing parameter yields null here, so it is skipped rather than throwing.
                    fi.LookupParameter("Number Of Columns")?.Set(DefaultColumns);
                    fi.LookupParameter("Number Of Rows")?.Set(DefaultRows);
                    fi.LookupParameter("ShowName")?.Set(1);
                    Logger.LogInfo(string.Format("{0}.{1}: compacted placed table {2} to {3} cols x {4} rows", nameof(SelectedOptionsListSizeUpdater), nameof(Execute), fi.Id, DefaultColumns, DefaultRows));
                }
            }
            catch (Exception ex)
            {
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
            return ChangePriority.Annotations;
        }
    }
}
