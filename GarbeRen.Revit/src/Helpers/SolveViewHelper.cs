using Autodesk.Revit.DB;
using System;
using System.Linq;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Ensures the project always has at least one Solve View (a view that participates in modifier evaluation).
    /// If no existing view is a Solve View, a default plan view is created on the level closest to elevation 0
    /// and recorded as the Solve View under Project Settings; if no levels exist, the function logs a warning and
    /// returns false without creating anything — the user can pick a view manually later.
    /// </summary>
    public sealed class SolveViewHelper
    {
        /// <summary>
        /// Returns true if the project has at least one flagged Solve View after this function runs.
        /// Returns false if detection or creation failed (e.g. no levels in the document).
        /// </summary>
        public static bool EnsureDefaultSolveViewExists(Document doc)
        {
            Logger.LogDebug($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}");

            bool foundExisting = false;
            try {
                // Step 1: check if any plan view in the document is already a Solve View.
                foreach (ViewPlan view in new FilteredElementCollector(doc)
                                               .OfClass(typeof(ViewPlan))
                                               .Cast<ViewPlan>()) {
                    if (view is null || view.IsValidObject == false) continue;
                    if (view.IsTemplate) continue;   // skip view templates

                    // Quick check by name first — default is named after GarbeRenDefaults.DefaultPrimarySolveViewName.
                    if (view.Name.Equals(GarbeRenDefaults.DefaultPrimarySolveViewName, StringComparison.OrdinalIgnoreCase)) {
                        // A name match, compared ignoring case, is accepted without checking the
                        // schema entity.
                        Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View already exists by name — '{view.Name}' (Id={view.Id.Value})");
                        foundExisting = true;
                        break;
                    }

                    // Proper check: does the view carry a valid RDO SolveView schema entity?
                    // ElementDaoFactory.Create(view) is the generic factory — no category check needed.
                    try {
                        // Any exception from the entity lookup counts as not a Solve View and the
                        // scan moves on to the next view.
                        DataIsolation.Interfaces.IElementDao viewDao = ElementDaoFactory.Create(view);
                        if (viewDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)viewDao)).IsValid()) {
                            Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View already exists by schema — '{view.Name}' (Id={view.Id.Value})");
                            foundExisting = true;
                            break;
                        }
                    }
                    catch (Exception ex) {
                        // Most views won't have the entity — that's fine, just continue.
                        Logger.LogDebug($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: View '{view.Name}' lacks schema entity - {ex.Message}");
                    }
                }
            }
            catch (Exception ex) {
                // When detection fails nothing is created, so an unreadable state never adds a
                // further default view.
                Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Solve View detection failed — {ex.Message}");
                return false;
            }

            if (foundExisting) {
                return true;
            }

            // Step 2: no Solve View found anywhere — create a default on the level closest to elevation 0.
            Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: No Solve View found — creating default '*GarbeRen Solve*'");

            try {
                Level lowest = null;
                // Ties keep the first level found, since only a strictly smaller absolute
                // elevation replaces it. Example: -3 beats 4; between -3 and 3 the first collected
                // wins.
                foreach (Level lvl in new FilteredElementCollector(doc).OfClass(typeof(Level)).Cast<Level>()) {
                    if (lowest is null) {
                        lowest = lvl;
                    }
                    else if (Math.Abs(lvl.Elevation) < Math.Abs(lowest.Elevation)) {
                        lowest = lvl;     // choose the level closest to elevation 0
                    }
                }

                if (lowest is null) {
                    // No levels in the document yet — can't create a view.
                    Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: No levels found in document — cannot create Solve View");
                    return false;
                }

                // Step 3: create the view inside a transaction.
                ElementId createdViewId = null;
                // Creation, naming, configuration and tagging share one transaction, so any throw
                // rolls back the whole view.
                using (var trans = new Transaction(doc, "RDO: Create default Solve View")) {
                    trans.Start();
                    try {
                        ViewPlan view = CreateSolveViewPlan(doc, lowest);
                        trans.Commit();
                        // The id is read after commit and saved to Project Settings only
                        // afterwards, so only a committed view is recorded.
                        createdViewId = view.Id;
                    }
                    catch (Exception ex) {
                        trans.RollBack();
                        Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Transaction failed — {ex.Message}");
                        return false;
                    }
                }

                // Step 4: record the new view's id in Project Settings (not on the view element).
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.PrimarySolveViewSchema(), createdViewId);

                Logger.LogInfo($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Created default Solve View '*GarbeRen Solve*' (Id={createdViewId.Value}) on level '{lowest.Name}'");
                return true;
            }
            catch (Exception ex) {
                Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(EnsureDefaultSolveViewExists)}: Failed to create Solve View — {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Creates a plan view on the given level with wireframe display, medium detail,
        /// a top clip offset of 500 internal units, and no template assigned,
        /// and tags it with the RDO SolveView schema entity.
        /// Must be invoked inside an active Transaction.
        /// </summary>
        public static ViewPlan CreateSolveViewPlan(Document doc, Level level)
        {
            // The caller must have a transaction open; this method neither starts nor commits one.
            Logger.LogDebug($"{nameof(SolveViewHelper)}.{nameof(CreateSolveViewPlan)}");

            // Create the view itself.
            ViewPlan view = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), level.Id);
            // The name is set outside the configuration try, so if Revit rejects it the exception
            // leaves this method and the caller rolls back.
            view.Name = GarbeRenDefaults.DefaultPrimarySolveViewName;

            // === Step 4a: apply defaults (no template) ===
            try {
                // 1) No view template — explicit so the view is fully detached from any template inheritance.
                view.ViewTemplateId = ElementId.InvalidElementId;

                // 2) Link the view range planes to the view's level and set the top clip offset.
                PlanViewRange range = view.GetViewRange();
                // The template was cleared first because an assigned template would otherwise
                // control the view range.
                range.SetLevelId(PlanViewPlane.CutPlane,        level.Id);
                range.SetLevelId(PlanViewPlane.BottomClipPlane, level.Id);
                range.SetLevelId(PlanViewPlane.ViewDepthPlane,  level.Id);
                // 500 is in Revit internal units, which are feet, measured from the top plane's
                // reference.
                range.SetOffset (PlanViewPlane.TopClipPlane, 500d);
                view.SetViewRange(range);

                // 3) Display the model as wireframe.
                view.DisplayStyle = DisplayStyle.Wireframe;
                // A failure anywhere in this block only logs; settings applied before the throw
                // are kept.
                view.DetailLevel  = ViewDetailLevel.Medium;
            }
            catch (Exception ex) {
                // Property set failed (e.g. type doesn't accept them) — not fatal, view is usable.
                Logger.LogWarning($"{nameof(SolveViewHelper)}.{nameof(CreateSolveViewPlan)}: Could not configure properties of '{view.Name}' (Id={view.Id.Value}) — {ex.Message}");
            }

            // === Step 4b: tag the new view as a Solve View via RDO schema ===
            DataIsolation.Interfaces.IElementDao viewDao = ElementDaoFactory.Create(view);
            // Tagging is outside the try above, so a failure here propagates and the caller rolls
            // back the view.
            viewDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.SolveViewSchema((ElementDao)viewDao)));

            return view;
        }
    }
}
