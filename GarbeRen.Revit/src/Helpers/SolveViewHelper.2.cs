/*
 * Makes sure the document has a plan view that acts as the Solve View. It first scans plan views
 * and succeeds on the first one that has the default Solve View name or carries a valid entity of
 * the Solve View schema. If none is found, it creates a floor plan on the level whose elevation is
 * nearest zero, all inside one transaction. That step names the view, sets its view range, display
 * style and detail level, and tags it with the schema. After the commit, the new view's Id is
 * saved as a project setting. Failures are logged and reported as false rather than thrown.
 */
using System;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.EntityDao;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Helpers
{
    [StandardModule]
    public sealed class SolveViewHelper
    {
        /// <summary>
        /// Ensures a default "Solve View" exists. Existing Solve Views are reused; when
        /// none exist, a plan view is created at the level whose elevation is closest to zero.
        /// </summary>
        public static bool EnsureDefaultSolveViewExists(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}");

            // 1) Check for an existing GarbeRen-tagged Solve View
            try
            {
                // The collector is limited to ViewPlan elements. The enumerator is disposed when
                // the block exits, including the early returns.
                using var enumerator = new FilteredElementCollector(doc).OfClass(typeof(ViewPlan)).Cast<ViewPlan>().GetEnumerator();
                while (enumerator.MoveNext())
                {
                    ViewPlan vp = enumerator.Current;

                    // Views that are no longer valid and view templates are never treated as a
                    // Solve View.
                    if (vp is null || !vp.IsValidObject || vp.IsTemplate)
                        continue;

                    // By name first (cheap)
                    if (string.Equals(vp.Name, GarbeRenDefaults.DefaultPrimarySolveViewName, StringComparison.OrdinalIgnoreCase))
                    {
                        // The name match ignores case and returns true without checking the
                        // schema.
                        Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View already exists by name — '{vp.Name}' (Id={vp.Id.Value})");
                        return true;
                    }

                    // By schema (alternate name)
                    try
                    {
                        // The schema check has its own try, so a view whose lookup throws is
                        // logged and skipped and the scan carries on.
                        GarbeRen.DataIsolation.Interfaces.IElementDao viewDao = ElementDaoFactory.Create(vp);

                        if (viewDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)viewDao)).IsValid())
                        {
                            Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View already exists by schema — '{vp.Name}' (Id={vp.Id.Value})");
                            return true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // SetProjectError and ClearProjectError record the exception in the Visual
                        // Basic runtime error state and then clear it. This leaves that state
                        // empty after the handler.
                        ProjectData.SetProjectError(ex);
                        Exception ex2 = ex;
                        Logger.LogDebug($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: View '{vp.Name}' lacks schema entity - {ex2.Message}");
                        ProjectData.ClearProjectError();
                    }
                }
            }
            catch (Exception ex3)
            {
                // If the scan itself fails, the method returns false without trying to create a
                // view. An unreadable document therefore never gets a new view.
                ProjectData.SetProjectError(ex3);
                Exception ex4 = ex3;
                Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View detection failed — {ex4.Message}");
                ProjectData.ClearProjectError();
                return false;
            }

            // 2) No Solve View found — create one at the level closest to elevation zero
            Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: No Solve View found — creating default '{GarbeRenDefaults.DefaultPrimarySolveViewName}'");

            // This try covers level search, creation and saving the setting. Any exception it
            // misses ends in the outer catch below.
            try
            {
                // Find the level whose elevation is closest to zero
                Level lowestLevel = null;

                // The strict comparison of absolute elevations keeps the level nearest zero, and
                // the first one seen wins a tie. For example, elevations -3, 4 and 2.5 give 3, 4
                // and 2.5, so the 2.5 level is chosen.
                using (var lvlEnum = new FilteredElementCollector(doc).OfClass(typeof(Level)).GetEnumerator())
                {
                    while (lvlEnum.MoveNext())
                    {
                        Level lvl = (Level)lvlEnum.Current;
                        if (lowestLevel is null)
                            lowestLevel = lvl;
                        else if (Math.Abs(lvl.Elevation) < Math.Abs(lowestLevel.Elevation))
                            lowestLevel = lvl;
                    }
                }

                // If the document has no levels, no transaction is opened and nothing changes.
                if (lowestLevel is null)
                {
                    Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: No levels found in document — cannot create Solve View");
                    return false;
                }

                // Create the view in a transaction
                ElementId createdViewId = null;

                // Creating and changing elements requires an open transaction. It is either
                // committed or explicitly rolled back below.
                using (Transaction t = new Transaction(doc, "RDO: Create default Solve View"))
                {
                    t.Start();

                    try
                    {
                        // The view uses the document's default floor-plan view type. If that
                        // fails, the inner catch rolls everything back.
                        ViewPlan viewPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), lowestLevel.Id);
                        // Name it
                        viewPlan.Name = GarbeRenDefaults.DefaultPrimarySolveViewName;

                        // Set the view range
                        PlanViewRange viewRange = viewPlan.GetViewRange();
                        // Linking these planes to the view's own level makes them relative to it
                        // rather than to other levels.
                        viewRange.SetLevelId(PlanViewPlane.CutPlane, lowestLevel.Id);
                        // The cut, bottom and view-depth planes all point at the view's own level.
                        // For the top clip plane, only its offset changes.
                        viewRange.SetLevelId(PlanViewPlane.BottomClipPlane, lowestLevel.Id);
                        viewRange.SetLevelId(PlanViewPlane.ViewDepthPlane, lowestLevel.Id);
                        // 500 is in the document's internal length units.
                        viewRange.SetOffset(PlanViewPlane.TopClipPlane, 500d);
                        // Edits to the range object take effect only when it is written back here.
                        viewPlan.SetViewRange(viewRange);

                        // Set view detail level and display style for better visibility
                        viewPlan.DisplayStyle = DisplayStyle.Wireframe;
                        // DetailLevel is set to Medium, and DisplayStyle above to Wireframe, so
                        // the new view shows model elements as simple lines.
                        viewPlan.DetailLevel = ViewDetailLevel.Medium;

                        // Tag the view with GarbeRen schema (mark as Solve View)
                        GarbeRen.DataIsolation.Interfaces.IElementDao viewDao = ElementDaoFactory.Create(viewPlan);
                        // The schema tag is written in the same transaction as the view, so a
                        // rollback removes both together.
                        viewDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema((ElementDao)viewDao)));

                        // The Id is read only after a successful commit, so createdViewId is set
                        // only for a view that is kept.
                        t.Commit();

                        createdViewId = viewPlan.Id;
                    }
                    catch (Exception ex5)
                    {
                        ProjectData.SetProjectError(ex5);
                        Exception ex6 = ex5;

                        // Rolling back discards the view, its name, range and tag, and the method
                        // reports false.
                        t.RollBack();
                        Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Transaction failed — {ex6.Message}");
                        ProjectData.ClearProjectError();
                        return false;
                    }
                }

                // Store the created view ID for later retrieval
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), createdViewId);

                // The setting is saved after the commit, outside the transaction. If saving
                // throws, the outer catch returns false even though the view already exists.
                Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Created default Solve View '{GarbeRenDefaults.DefaultPrimarySolveViewName}' (Id={createdViewId.Value}) on level '{lowestLevel.Name}'");
                return true;
            }
            catch (Exception ex7)
            {
                // Any failure after detection, such as in level lookup or saving the setting, is
                // logged as a warning and returns false.
                ProjectData.SetProjectError(ex7);
                Exception ex8 = ex7;
                Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Failed to create Solve View — {ex8.Message}");
                ProjectData.ClearProjectError();
                return false;
            }
        }
    }

}
