/*
 * Opens the add-in's modeless WPF windows over Revit: option editors for properties, text and
 * scope boxes, the view-section marker manager, the solve and upload progress windows, and the
 * detail bubble tools. Most methods follow one pattern: read the active document, build the window
 * and store it in an ExtApp field, create a handler and wrap it with ExternalEvent.Create, hand
 * both to the window or its option model, parent the window to Revit's main window, then call
 * Show. The handler and event pair lets a modeless window ask Revit to run model changes later,
 * through the handler, instead of touching the model from the window itself. Each call overwrites
 * the stored field, so a second call for the same kind of window drops the reference to the first;
 * ShowDetailBrowser is the only method that checks the field before opening.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Extensions;
using GarbeRen.Revit.ViewModels;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Interop;
using GarbeRen.Revit.Models;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Attributes;
using System.Linq;
using Microsoft.VisualBasic;
using System.IO;

using Duende.IdentityModel.OidcClient;
using System;
using System.Collections.Generic;
using GarbeRen.Common.Models;
using Grid = Autodesk.Revit.DB.Grid;
using Newtonsoft.Json.Linq;
using GarbeRen.Common.Properties;

namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {
        #region Selected Property Options
        /// <summary>
        /// Shows the property options found on the current selection; Opts is wrapped in a new
        /// ObservableCollection so the window's list can bind to it, and ElemCount is stored on the
        /// window as SelElemCount.
        /// </summary>
        public void ShowSelPropertyOptDialog(UIApplication uiapp, List<PropertyOpt> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // The window is built from the active view and kept in the SelPropertyOpt field,
            // replacing any earlier instance held there.
            SelPropertyOpt = new SelPropertyOpt(doc.ActiveView);

            SelPropertyOpt.Opts = new ObservableCollection<PropertyOpt>(Opts);
            SelPropertyOpt.SelElemCount = ElemCount;


            // The handler is created first and then wrapped by ExternalEvent.Create; the window
            // keeps both, raising the event when it needs the handler to run inside Revit.
            var handler = new SelPropertyOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SelPropertyOpt.m_Handler = handler;
            SelPropertyOpt.m_ExEvent = exEvent;

            // Setting Owner through WindowInteropHelper parents the WPF window to Revit's native
            // main window, so it stays in front of Revit and minimizes with it.
            var dialog = new WindowInteropHelper(SelPropertyOpt);
            dialog.Owner = uiapp.MainWindowHandle;



            // Show returns at once instead of blocking like ShowDialog, so Revit stays usable
            // while the window is open.
            SelPropertyOpt.Show();
        }

        /// <summary>
        /// Opens the editor for one property option; PrepareForEdit runs before the property count
        /// is checked, so the check sees the option's prepared state.
        /// </summary>
        public void ShowEditPropertyOptDialog(UIApplication uiapp, PropertyOpt EditOpt)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;


            EditOpt.PrepareForEdit(doc);

            // With no properties an information box is shown and no window is created, so the
            // EditPropertyOpt field keeps whatever it held before.
            if (EditOpt.Properties.Count < 1) MessageBox.Show("Selected Object(s) have no Properties.", "No Properties", MessageBoxButton.OK, MessageBoxImage.Information);
            else
            {
                EditPropertyOpt = new EditPropertyOpt(doc.ActiveView);
                EditPropertyOpt.EditOpt = EditOpt;
                // The first condition becomes the selected one; this needs Conditions to hold at
                // least one entry, since indexing an empty list throws
                // ArgumentOutOfRangeException.
                EditPropertyOpt.EditOpt.SelCond = EditOpt.Conditions[0];
                EditPropertyOpt.SelElemCount = EditOpt.Elems.Count;

                // A second option is read from EditOpt.Elem and prepared the same way as EditOpt,
                // so the window holds both the option being edited and the one stored on the
                // element.
                EditPropertyOpt.OriginalOpt = OptionTools.GetPropertyOption(doc, EditOpt.Elem, false);
                EditPropertyOpt.OriginalOpt.PrepareForEdit(doc);


                //save any changes to the selected object///////
                var handler = new EditPropertyOptHandler();
                ExternalEvent exEvent = ExternalEvent.Create(handler);
                // Here the handler and event go on the option model rather than on the window
                // itself.
                EditPropertyOpt.EditOpt.m_Handler = handler;
                EditPropertyOpt.EditOpt.m_ExEvent = exEvent;
                // The garberen XML is read from the document once, when the dialog opens.
                EditPropertyOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                // Same owner setup as the other dialogs; the window is then shown modelessly.
                var dialog = new WindowInteropHelper(EditPropertyOpt);
                dialog.Owner = uiapp.MainWindowHandle;
                EditPropertyOpt.Show();
            }

        }
        #endregion
        #region Selected Text Options
        /// <summary>
        /// Text counterpart of ShowSelPropertyOptDialog: the same steps with TextOpt, the
        /// SelTextOpt window and a SelTextOptHandler.
        /// </summary>
        public void ShowSelTextOptDialog(UIApplication uiapp, List<TextOpt> Opts, int ElemCount)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            SelTextOpt = new SelTextOpt(doc.ActiveView);

            SelTextOpt.Opts = new ObservableCollection<TextOpt>(Opts);
            SelTextOpt.SelElemCount = ElemCount;


            var handler = new SelTextOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SelTextOpt.m_Handler = handler;
            SelTextOpt.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SelTextOpt);
            dialog.Owner = uiapp.MainWindowHandle;



            SelTextOpt.Show();
        }
        #endregion
        #region View Section Markers manager
        /// <summary>
        /// Opens the modeless view-section marker dialog.
        /// </summary>
        public void ShowViewSectionMarkerDialog(UIApplication uiapp)
        {
            //--------------------------------------------------------------
            // 1) Get the active Revit document
            //--------------------------------------------------------------
            UIDocument uidoc = uiapp.ActiveUIDocument;
            // The view-section marker window is given the whole document rather than the active
            // view.
            Document doc = uidoc.Document;

            //--------------------------------------------------------------
            // 2) Create the dialog and hand it the open document
            //--------------------------------------------------------------
            ViewSectionMarker = new ViewSectionMarker(doc);

            //--------------------------------------------------------------
            // 3) External-event setup (Revit requires this on its UI thread)
            //--------------------------------------------------------------
            var handler = new ViewSectionMarkerHandler();
            // Handler and event are attached before RefreshAll runs, so the window already holds
            // them during its first load.
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            ViewSectionMarker.m_Handler = handler;
            ViewSectionMarker.m_ExEvent = exEvent;

            //--------------------------------------------------------------
            // 4) First data load
            //--------------------------------------------------------------
            ViewSectionMarker.RefreshAll();

            //--------------------------------------------------------------
            // 5) Make the window owned by Revit and show it modelessly
            //--------------------------------------------------------------
            var dialog = new WindowInteropHelper(ViewSectionMarker);
            dialog.Owner = uiapp.MainWindowHandle;
            ViewSectionMarker.Show();
        }
        #endregion

        #region Text Options
        /// <summary>
        /// Opens the text option editor; unlike the property editor there is no PrepareForEdit call
        /// and no empty check before the window is built.
        /// </summary>
        public void ShowEditTextOptDialog(UIApplication uiapp, TextOpt EditOpt)
        {

            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            EditTextOpt = new EditTextOpt(doc.ActiveView);
            EditTextOpt.EditOpt = EditOpt;

            // The stored text option is read from EditOpt.Elem before the selected condition is
            // set on the edited copy.
            EditTextOpt.OriginalOpt = OptionTools.GetTextOption(doc, EditOpt.Elem);
            // Requires EditOpt.Conditions to have at least one entry; an empty list throws here
            // before any window is shown.
            EditTextOpt.EditOpt.SelCond = EditOpt.Conditions[0];


            EditTextOpt.SelElemCount = EditOpt.Elems.Count;


            //save any changes to the selected object///////
            var handler = new EditTextOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            EditTextOpt.EditOpt.m_Handler = handler;
            EditTextOpt.EditOpt.m_ExEvent = exEvent;
            // The garberen XML is read from the document once, when the dialog opens, as in the
            // property editor.
            EditTextOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            var dialog = new WindowInteropHelper(EditTextOpt);
            dialog.Owner = uiapp.MainWindowHandle;
            EditTextOpt.Show();


        }
        #endregion
        #region Scope Box Options
        /// <summary>
        /// Finds a scope box to edit, from the current selection or by asking the user to pick one,
        /// then opens its option editor.
        /// </summary>
        public void ShowScopeBoxOptDialog(UIApplication uiapp)
        {
            Autodesk.Revit.UI.UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            Element ScopeBox = null;

            // The selection is used directly only when exactly one element is selected and its
            // category is OST_VolumeOfInterest (scope boxes); two selected elements, or one wall,
            // fall through to the pick prompt.
            if (uidoc.Selection.GetElementIds().Count == 1 && doc.GetElement(uidoc.Selection.GetElementIds().ElementAtOrDefault(0)).Category.Id.Value == (long)BuiltInCategory.OST_VolumeOfInterest)
            {
                ScopeBox = doc.GetElement(uidoc.Selection.GetElementIds().ElementAtOrDefault(0));
            }
            else
            {
                // try it as the pick scope box option and if there nothing selected then return.
                try
                {
                    // PickObject with this filter limits which elements the user can pick;
                    // pressing Escape makes Revit throw OperationCanceledException, which lands in
                    // the catch below and ends the method with no window opened.
                    SelScopeBoxFilter scopeBoxClassfilter = new SelScopeBoxFilter();
                    Reference r = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, scopeBoxClassfilter, "Select Scope Box");

                    // if it gets here then a scopebox was selected by the user.
                    ScopeBox = doc.GetElement(r);
                    List<ElementId> ids = new List<ElementId>();
                    ids.Add(ScopeBox.Id);
                    // The picked scope box becomes the Revit selection, so both paths leave the
                    // same single element selected.
                    uidoc.Selection.SetElementIds(ids);

                }
                catch (Exception ex)
                {
                    // if we are here there was an exception. This will usually mean someone cancelled out of picking a scope box
                    return;
                }



            }


            // The scope box is set on the window's default option first, so if no stored option is
            // found the window still edits the chosen scope box.
            EditScopeBoxOpt = new EditScopeBoxOpt(doc.ActiveView);
            EditScopeBoxOpt.ScopeBoxOpt.ScopeBox = ScopeBox;


            // proceed to fetch the option
            var selectedScopeBoxOption = OptionTools.GetScopeBoxOptionForEdit(doc, ScopeBox);
            // When an option is found it replaces the default, and OriginalScopeBoxOpt comes from
            // a second call rather than from reusing the first result.
            if (selectedScopeBoxOption != null)
            {
                EditScopeBoxOpt.ScopeBoxOpt = selectedScopeBoxOption;
                EditScopeBoxOpt.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, ScopeBox);
            }

            //save any changes to the selected object///////
            var handler = new EditScopeBoxOptHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            // The handler and event are attached after the possible replacement above, so they
            // land on the option object the window actually uses.
            EditScopeBoxOpt.ScopeBoxOpt.m_Handler = handler;
            EditScopeBoxOpt.ScopeBoxOpt.m_ExEvent = exEvent;
            EditScopeBoxOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            var dialog = new WindowInteropHelper(EditScopeBoxOpt);
            dialog.Owner = uiapp.MainWindowHandle;
            EditScopeBoxOpt.Show();
        }
        #endregion

        #region BatchSolve

        /// <summary>
        /// Opens progress for solving one project; _CloudModel is passed as text through
        /// bool.ToString, giving "True" or "False".
        /// </summary>
        public void ShowSolveProjectProgress(UIApplication uiapp, string _lspecfile, string _SolveFilePath, List<OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel)
        {
            SolveProjectProgress = new SolveProjectProgress(_lspecfile, _SolveFilePath, _OptSels, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel.ToString());
            // Every solve window below gets its own new SolveHandler and ExternalEvent, even when
            // several share one stored field.
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveProjectProgress.m_Handler = handler;
            SolveProjectProgress.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SolveProjectProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveProjectProgress.Show();


        }

        /// <summary>
        /// In-place solve of the open document; the UIApplication, document and view choices go
        /// straight to the window's constructor.
        /// </summary>
        public void ShowSolveInPlaceProgress(UIApplication uiapp, Document _doc, string _lspecfile, List<OptSel> _OptSels, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
        {
            SolveInPlaceProgress = new SolveInPlaceProgress(uiapp, _doc, _lspecfile, _OptSels, _3D, _3D_Active, _3D_SelViews, _3D_Plans, _ViewPlans);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveInPlaceProgress.m_Handler = handler;
            SolveInPlaceProgress.m_ExEvent = exEvent;
            var dialog = new WindowInteropHelper(SolveInPlaceProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveInPlaceProgress.Show();
        }

        /// <summary>
        /// Same as ShowSolveInPlaceProgress but passes a list of selected elements in place of
        /// option selections, and stores the window in its own field.
        /// </summary>
        public void ShowSolveInPlacePartialProgress(UIApplication uiapp, Document _doc, string _lspecfile, List<Element> SelElems, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
        {
            SolveInPlaceProgressPartial = new SolveInPlaceProgressPartial(uiapp, _doc, _lspecfile, SelElems, _3D, _3D_Active, _3D_SelViews, _3D_Plans, _ViewPlans);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveInPlaceProgressPartial.m_Handler = handler;
            SolveInPlaceProgressPartial.m_ExEvent = exEvent;
            var dialog = new WindowInteropHelper(SolveInPlaceProgressPartial);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveInPlaceProgressPartial.Show();
        }

        /// <summary>
        /// No handler or external event is created here; SolveRequest.SolveMultiFamily tells the
        /// window which kind of run it performs.
        /// </summary>
        public void ShowMultiFamilyProgress(UIApplication uiapp, List<GarbeRen.Common.ViewModels.UnitTabViewModel> units, GarbeRen.Common.ViewModels.GeneralTabViewModel generalInfo)
        {
            // Create the progress window
            SolveMultiFamilyProgress = new SolveMultiFamilyProgress(uiapp, units, generalInfo, SolveRequest.SolveMultiFamily);

            // Set the owner window
            var dialog = new WindowInteropHelper(SolveMultiFamilyProgress);
            dialog.Owner = uiapp.MainWindowHandle;

            // Show the window
            SolveMultiFamilyProgress.Show();
        }

        /// <summary>
        /// Uses the same SolveMultiFamilyProgress field as a new solve, adds
        /// SolveRequest.EditMultiFamily and the original data, and replaces any window stored
        /// there.
        /// </summary>
        public void ShowEditMultiFamilyProgress(UIApplication uiapp, List<GarbeRen.Common.ViewModels.UnitTabViewModel> units, GarbeRen.Common.ViewModels.GeneralTabViewModel generalInfo, GarbeRen.Common.Models.MultiFamilySolveData originalData)
        {
            // Create the edit progress window with original data for comparison
            SolveMultiFamilyProgress = new SolveMultiFamilyProgress(uiapp, units, generalInfo, SolveRequest.EditMultiFamily, originalData);

            // Set the owner window
            var dialog = new WindowInteropHelper(SolveMultiFamilyProgress);
            dialog.Owner = uiapp.MainWindowHandle;

            // Show the window
            SolveMultiFamilyProgress.Show();
        }

        /// <summary>
        /// Reverse in-place solve takes only the application and document; the usual handler,
        /// event, owner and Show steps follow.
        /// </summary>
        public void ShowReverseSolveInPlaceProgress(UIApplication uiapp, Document _doc)
        {
            ReverseSolveInPlaceProgress = new ReverseSolveInPlaceProgress(uiapp, _doc);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            ReverseSolveInPlaceProgress.m_Handler = handler;
            ReverseSolveInPlaceProgress.m_ExEvent = exEvent;
            var dialog = new WindowInteropHelper(ReverseSolveInPlaceProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            ReverseSolveInPlaceProgress.Show();
        }

        /// <summary>
        /// The count is read from APSTools.CloudModelUploadList at the moment of the call; items
        /// added later do not change the number passed in.
        /// </summary>
        public void ShowProgress(UIApplication uiapp) {

            SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(APSTools.CloudModelUploadList.Count);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveMultipleProjectsProgress.m_Handler = handler;
            SolveMultipleProjectsProgress.m_ExEvent = exEvent;
            var dialog = new WindowInteropHelper(SolveMultipleProjectsProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveMultipleProjectsProgress.Show();

        }

        /// <summary>
        /// Same as ShowProgress, but the caller supplies the count.
        /// </summary>
        public void ShowUploadingProgress(UIApplication uiapp, int count)
        {

            SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(count);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveMultipleProjectsProgress.m_Handler = handler;
            SolveMultipleProjectsProgress.m_ExEvent = exEvent;
            var dialog = new WindowInteropHelper(SolveMultipleProjectsProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveMultipleProjectsProgress.Show();

        }



        /// <summary>
        /// ShowProgress, ShowUploadingProgress, this method and ShowSolveLotProgress all write
        /// SolveMultipleProjectsProgress, so whichever runs last owns the field.
        /// </summary>
        public void ShowSolveMultipleProjectsProgress(UIApplication uiapp, string _lspecfile, List<OptSel> _OptSels, List<RevitProjectFile> _SelProjectFiles, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel)
        {
            SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(_lspecfile, _OptSels, _SelProjectFiles, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel, SolveRequest.SolveMultipleProjects );
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveMultipleProjectsProgress.m_Handler = handler;
            SolveMultipleProjectsProgress.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SolveMultipleProjectsProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveMultipleProjectsProgress.Show();


        }

        /// <summary>
        /// Preview solve reuses SolveProjectProgress with an empty solve path, all three export
        /// flags false and routines off, passing scope box options in place of the cloud flag.
        /// </summary>
        public void ShowPreviewSolveProgress(UIApplication uiapp, string _lspecfile, List<OptSel> _OptSels, bool _Mirror, List<ScopeBoxOpt> ScopeBoxOpts)
        {
            SolveProjectProgress = new SolveProjectProgress(_lspecfile, "", _OptSels, false, false, false, _Mirror, false, ScopeBoxOpts);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveProjectProgress.m_Handler = handler;
            SolveProjectProgress.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SolveProjectProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveProjectProgress.Show();


        }

        /// <summary>
        /// outputCategory defaults to null and exportPdf to false when the caller leaves them out;
        /// both go straight to the window.
        /// </summary>
        public void ShowSolveOptionSetsProgress(UIApplication uiapp, string _lspecfile, List<OptSet> _OptSets, List<RevitProjectFile> _SelProjectFiles, List<ViewModel> _ExportViews, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel, string outputCategory = null, bool exportPdf = false)
        {
            SolveOptionSetsProgress = new SolveOptionSetsProgress(_lspecfile, _OptSets, _SelProjectFiles, _ExportViews, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel, outputCategory, exportPdf);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveOptionSetsProgress.m_Handler = handler;
            SolveOptionSetsProgress.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SolveOptionSetsProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveOptionSetsProgress.Show();

        }


        /// <summary>
        /// Lot solve builds the multi-project window from a dispatch note with
        /// SolveRequest.SolveLot.
        /// </summary>
        public void ShowSolveLotProgress(UIApplication uiapp, DispatchNote _dn)
        {
            SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(_dn, SolveRequest.SolveLot);
            var handler = new SolveHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            SolveMultipleProjectsProgress.m_Handler = handler;
            SolveMultipleProjectsProgress.m_ExEvent = exEvent;

            var dialog = new WindowInteropHelper(SolveMultipleProjectsProgress);
            dialog.Owner = uiapp.MainWindowHandle;
            SolveMultipleProjectsProgress.Show();


        }


        #endregion

        #region // Detail Bubbles
        /// <summary>
        /// The handler and event are created before the view model and passed into it; if the view
        /// model finds no bubbles the method returns, and the event is created anyway.
        /// </summary>
        public void ShowEditDetailBubble(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            EditDetailBubbleHandler handler = new EditDetailBubbleHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);

            // The view model takes the document, handler, event and a false flag; its SelBubbles
            // count decides whether a window is shown.
            var viewModel = new ViewModels.EditDetailBubbleViewModel(doc, handler, exEvent, false);

            if (viewModel.SelBubbles.Count < 1) return;

            EditDetailBubble = new EditDetailBubble(viewModel);

            var helper = new WindowInteropHelper(EditDetailBubble);
            helper.Owner = uiapp.MainWindowHandle;
            EditDetailBubble.Show();
        }


        /// <summary>
        /// Opens a review of bubbles and viewports across two documents; the view model receives
        /// both lists together with the handler and event.
        /// </summary>
        public void ShowReviewDetailAssociations(UIApplication uiapp, Document sourceDoc, Document destinationDoc, 
            List<AnnotationSymbol> bubbles, List<Viewport> viewPorts)
        {

            ReviewDetailAssociationsHandler handler = new ReviewDetailAssociationsHandler();
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            var viewModel = new ViewModels.ReviewDetailAssociationsViewModel(sourceDoc, destinationDoc, bubbles, viewPorts, handler, exEvent);
            ReviewDetailAssociations = new ReviewDetailAssociations(viewModel);

            var dialog = new System.Windows.Interop.WindowInteropHelper(ReviewDetailAssociations);
            dialog.Owner = uiapp.MainWindowHandle; // Ensures it stays above Revit

            // For modeless windows, don't set DialogResult - it's only for modal dialogs
            ReviewDetailAssociations.Show();
        }

        /// <summary>
        /// While the DetailBrowser field holds a window, further calls return without opening
        /// another; the handler here is built with both documents.
        /// </summary>
        public void ShowDetailBrowser(UIApplication uiapp, Document sourceDoc, Document destinationDoc)
        {
            if (this.DetailBrowser !=null) return;
            UIDocument uidoc = uiapp.ActiveUIDocument;

            DetailBrowserHandler handler = new DetailBrowserHandler(sourceDoc, destinationDoc);
            ExternalEvent exEvent = ExternalEvent.Create(handler);
            var viewModel = new ViewModels.DetailBrowserViewModel(sourceDoc, destinationDoc, handler, exEvent);
            DetailBrowser = new DetailBrowser(viewModel);

            var dialog = new System.Windows.Interop.WindowInteropHelper(DetailBrowser);
            dialog.Owner = uiapp.MainWindowHandle; // Ensures it stays above Revit

            // For modeless windows, don't set DialogResult - it's only for modal dialogs
            DetailBrowser.Show();
        }

        #endregion


    }
}
