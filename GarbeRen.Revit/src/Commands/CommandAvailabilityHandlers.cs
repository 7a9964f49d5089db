/*
 * Decides, for each add-in command, whether Revit should enable its button: Revit calls
 * IsCommandAvailable on the class tied to a button and greys the button out when it returns false.
 * Most checks begin with the shared GarbeRenAvailable.IsAvailable gate and then add conditions on
 * the active document, the active view's type, or fields of the shared ExtApp.thisApp instance. A
 * non-null Edit… or …Progress field on ExtApp.thisApp blocks the commands that test it, so those
 * buttons stay off until the field is cleared. No check reads the CategorySet argument, and the
 * classes hold no state of their own, so each call re-reads the application and ExtApp.thisApp.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Linq;

namespace GarbeRen.Revit.Commands
{
    /// <summary>
    /// Enabled whenever the shared gate passes; no open document or view is required.
    /// </summary>
    public class GarbeRenAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            return true;
        }

        #endregion
    }

    public class CloudModelUploadAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Beyond the shared gate, the upload also waits until TokenHandler holds a current
            // token; while CurrentToken is null the button stays off.
            if (AutoDesk_Platform_Services.TokenHandler.CurrentToken == null) return false;

            return true;
        }

        #endregion
    }

    public class CloudModelSettingsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            var uiDoc = ui.ActiveUIDocument;
            // ActiveUIDocument is null when no project is open, so this guard must come before the
            // Document is read.
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;
            // Only models hosted in the cloud pass; local and file-based models leave the settings
            // button disabled.
            if (!doc.IsModelInCloud) return false;

            return true;
        }

        #endregion
    }

    public class ManageLinkPathsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Needs only the shared gate and an open document; the document itself adds no further
            // condition.
            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;

            return true;
        }

        #endregion
    }

    public class SettingsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            return true;
        }

        #endregion
    }

    public class IntAutoDimAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        /// <summary>
        /// Returns false in every case without consulting any state, so this button is never
        /// enabled.
        /// </summary>
        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            return false;
        }

        #endregion
    }

    public class ExtOpeningAutoDimAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Stays off while ExtApp.thisApp.EditExtOpeningAutoDim holds an instance, so this
            // button cannot open a second one alongside it.
            if (ExtApp.thisApp.EditExtOpeningAutoDim != null) return false;

            return true;
        }

        #endregion
    }

    public class ObjectOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Same pattern as the other option classes, each keyed to its own Edit… field on
            // ExtApp.thisApp: a non-null field disables only its own button.
            if (ExtApp.thisApp.EditObjectOpt != null) return false;

            return true;
        }

        #endregion
    }

    public class TransformOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (ExtApp.thisApp.EditTransformOpt != null) return false;

            return true;
        }

        #endregion
    }

    public class LinkedFileOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (ExtApp.thisApp.EditLinkedFileOpt != null) return false;

            return true;
        }

        #endregion
    }

    public class PropertyOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (ExtApp.thisApp.EditPropertyOpt != null) return false;

            return true;
        }

        #endregion
    }

    public class TextOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (ExtApp.thisApp.EditTextOpt != null) return false;

            return true;
        }

        #endregion
    }

    public class InPlaceOptionLabelsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // The five accepted classes cover plans, 3D views, drafting views, sections and
            // elevations, and sheets; any other view class, such as a schedule, returns false.
            var view = ui.ActiveUIDocument.ActiveView;

            if (view is Autodesk.Revit.DB.View3D ||
                view is Autodesk.Revit.DB.ViewDrafting ||
                view is Autodesk.Revit.DB.ViewPlan ||
                view is Autodesk.Revit.DB.ViewSection ||
                view is Autodesk.Revit.DB.ViewSheet) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class ExtAutoDimAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            // Skips the shared gate entirely, so only an open document with a plan view active is
            // needed.
            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            if (uiDoc.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            return false;
        }

        #endregion
    }

    public class LocationOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Limited to ViewPlan instances, which include floor, ceiling and area plans.
            if (ui.ActiveUIDocument.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class ScopeBoxOptionAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // The scope-box edit check runs before the view check, so an open scope-box edit
            // disables the button even in a plan view.
            if (
                ExtApp.thisApp.EditScopeBoxOpt != null) return false;
            else if (ui.ActiveUIDocument.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class AutoPlaceExtAutoDimAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Plan views only, the same rule as the location and displace checks.
            if (ui.ActiveUIDocument.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class CopyToolsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            // Enabled whenever the shared gate passes.
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            return true;
        }

        #endregion
    }

    public class DisplaceOptionLabelsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Plan views only.
            if (ui.ActiveUIDocument.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class SolveViewAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Solve commands also require GarbeRenAvailable.IsSolvedInPlace for the current
            // application.
            if (!GarbeRenAvailable.IsSolvedInPlace(ui)) return false;

            // Any of these three operations being in progress blocks viewing the solve; unlike
            // SolveAvailabilityBase, SolveMultipleProjectsProgress is not tested here.
            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null) return false;

            // An 'as' cast that yields null means the active view is not a ViewPlan.
            if (ui.ActiveUIDocument.ActiveView as Autodesk.Revit.DB.ViewPlan == null) return false;

            return true;
        }

        #endregion
    }

    /// <summary>
    /// Shared rule for the project, lot and multifamily solve buttons; the three subclasses add
    /// nothing, so they are always enabled or disabled together.
    /// </summary>
    public abstract class SolveAvailabilityBase : IExternalCommandAvailability
    {
        protected SolveAvailabilityBase()
        {
        }

        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (!GarbeRenAvailable.IsSolvedInPlace(ui)) return false;

            // The browser view types are excluded, so a browser pane reported as the active view
            // disables solving.
            if (ui.ActiveUIDocument.ActiveView.ViewType == ViewType.ProjectBrowser || ui.ActiveUIDocument.ActiveView.ViewType == ViewType.SystemBrowser) return false;

            // Four blockers are tested here, including SolveMultipleProjectsProgress, which the
            // view, preview and in-place checks do not test.
            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveMultipleProjectsProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null) return false;

            return true;
        }

        #endregion
    }

    public class SolveProjectAvailability : SolveAvailabilityBase
    {
    }

    public class SolveLotAvailability : SolveAvailabilityBase
    {
    }

    public class SolveMultifamilyAvailability : SolveAvailabilityBase
    {
    }

    public class EditMultifamilyAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            // Editing is blocked by five progress or edit fields, the most of any check here,
            // including SolveMultiFamilyProgress.
            if (!GarbeRenAvailable.IsAvailable(ui))
                return false;
            // These application-level blockers are tested before the document guard, so an active
            // solve disables the button even with no project open.
            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveMultipleProjectsProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null ||
                ExtApp.thisApp.SolveMultiFamilyProgress != null)
                return false;

            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null)
                return false;

            if (uiDoc.ActiveView.ViewType == ViewType.ProjectBrowser || uiDoc.ActiveView.ViewType == ViewType.SystemBrowser)
                return false;

            try
            {
                // The final answer comes from MultiFamilyTools.HasMultiFamilySolveData, so the
                // button is on only when the document already holds multi-family solve data.
                return MultiFamilyTools.HasMultiFamilySolveData(uiDoc.Document);
            }
            catch (Exception ex)
            {
                // A failure while reading that data is logged as a warning and reported as
                // unavailable, so the exception does not propagate into Revit's availability
                // query.
                Logger.LogWarning($"{nameof(EditMultifamilyAvailability)}: Failed to read multi-family solve data - {ex.Message}");
                return false;
            }
        }

        #endregion
    }

    public class SolvePreviewAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (!GarbeRenAvailable.IsSolvedInPlace(ui)) return false;

            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;

            // Workshared documents are excluded from previews; the rest matches the in-place
            // check.
            if (doc.IsWorkshared) return false;

            if (ui.ActiveUIDocument.ActiveView.ViewType == ViewType.ProjectBrowser || ui.ActiveUIDocument.ActiveView.ViewType == ViewType.SystemBrowser) return false;

            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null) return false;

            return true;
        }

        #endregion
    }

    public class SolveInPlaceAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Same conditions as the preview check except that workshared documents are allowed.
            if (!GarbeRenAvailable.IsSolvedInPlace(ui)) return false;

            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;

            if (ui.ActiveUIDocument.ActiveView.ViewType == ViewType.ProjectBrowser || ui.ActiveUIDocument.ActiveView.ViewType == ViewType.SystemBrowser) return false;

            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null) return false;

            return true;
        }

        #endregion
    }

    public class SolveInPlacePartialAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            if (!GarbeRenAvailable.IsSolvedInPlace(ui)) return false;

            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;

            // Unlike the full in-place solve, the partial variant ignores the progress fields and
            // requires a plan view.
            if (ui.ActiveUIDocument.ActiveView is Autodesk.Revit.DB.ViewPlan) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class ReverseSolveInPlaceAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            var doc = uiDoc.Document;

            // Uses the static GarbeRenAvailable.IsSIP flag rather than IsSolvedInPlace(ui), so
            // this test does not depend on the UIApplication passed in.
            if (!GarbeRenAvailable.IsSIP) return false;

            if (ui.ActiveUIDocument.ActiveView.ViewType == ViewType.ProjectBrowser || ui.ActiveUIDocument.ActiveView.ViewType == ViewType.SystemBrowser) return false;

            if (
                ExtApp.thisApp.EditScopeBoxOpt != null ||
                ExtApp.thisApp.SolveProjectProgress != null ||
                ExtApp.thisApp.SolveOptionSetsProgress != null) return false;

            return true;
        }

        #endregion
    }

    public class AssignDetailAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Off while ExtApp.thisApp.EditDetailBubble holds an instance.
            if (ExtApp.thisApp.EditDetailBubble != null) return false;

            return true;
        }

        #endregion
    }

    /// <summary>
    /// Offered only while the document has no family named "MultiFam(GarbeRen)". Once the family is
    /// loaded the button turns off, so it can be inserted at most once per document. The shared
    /// availability check is not applied here.
    /// </summary>
    public class InsertMultiFamAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            var uiDoc = ui.ActiveUIDocument;
            if (uiDoc == null) return false;

            Document doc = uiDoc.Document;

            // The collector walks every Family element in the document each time Revit asks for
            // availability.
            var famCollector = new FilteredElementCollector(doc);
            famCollector.OfClass(typeof(Family));

            var famCollection = famCollector.Select(fam => (Family)fam);
            // Exact, case-sensitive string equality on Family.Name, so a family named with
            // different letter case or spacing is treated as absent.
            var matches = famCollection.Where(fam => fam.Name == "MultiFam(GarbeRen)");

            // Zero matches gives true; one or more gives false.
            if (matches.Count() < 1) return true;
            else
            {
                return false;
            }
        }

        #endregion
    }

    public class UpgradeProjectsAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
        {
            // Returns true for whatever state Revit asks about; no gate, document or view is
            // checked.
            return true;
        }

        #endregion
    }

    public class RdoConverterAvailability : IExternalCommandAvailability
    {
        #region Public Methods

        public bool IsCommandAvailable(UIApplication ui, CategorySet cs)
        {
            if (!GarbeRenAvailable.IsAvailable(ui)) return false;

            // Also requires the RdoConverterLicensed flag on ExtApp.thisApp.
            if (!ExtApp.thisApp.RdoConverterLicensed) return false;

            return true;
        }

        #endregion
    }
}
