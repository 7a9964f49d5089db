/*
 * Opens the add-in's modeless WPF windows from Revit: option selectors and editors, solve and
 * upload progress windows, and detail-bubble tools. Most methods build the window, create an
 * external-event handler and wrap it with ExternalEvent.Create, then give both to the window, its
 * option object or its view model, so the window can later raise the event and have the handler
 * run on Revit's API thread. Each window is stored in a field of this partial class, replacing any
 * earlier instance in that field; ShowDetailBrowser instead returns early while its field is set.
 * Every window is owned by Revit's main window through WindowInteropHelper and opened with Show,
 * so each method returns right away.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public partial class ExtApp : IExternalApplication
{
    /// <summary>
    /// Copies the caller's list into an ObservableCollection so the window sees later adds and
    /// removes. The handler and event go on the window itself, and ElemCount is shown as given, not
    /// counted here.
    /// </summary>
    public void ShowSelPropertyOptDialog(UIApplication uiapp, List<PropertyOpt> Opts, int ElemCount)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        // The window is built for the active view of the active document and replaces whatever
        // SelPropertyOpt held before.
        SelPropertyOpt = new SelPropertyOpt(doc.ActiveView);
        SelPropertyOpt.Opts = new System.Collections.ObjectModel.ObservableCollection<PropertyOpt>(Opts);
        SelPropertyOpt.SelElemCount = ElemCount;

        var handler = new SelPropertyOptHandler();
        var exEvent = ExternalEvent.Create(handler);
        SelPropertyOpt.m_Handler = handler;
        SelPropertyOpt.m_ExEvent = exEvent;

        // Setting Owner to Revit's main window handle keeps the WPF window above Revit and
        // minimizes it with Revit, even though the window is modeless.
        var wih = new WindowInteropHelper(SelPropertyOpt);
        wih.Owner = uiapp.MainWindowHandle;
        SelPropertyOpt.Show();
    }

    /// <summary>
    /// PrepareForEdit must run before the Properties check, since the check reads what it prepares.
    /// Zero properties gives an information box and returns, leaving EditPropertyOpt as it was.
    /// </summary>
    public void ShowEditPropertyOptDialog(UIApplication uiapp, PropertyOpt EditOpt)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        EditOpt.PrepareForEdit(doc);
        if (EditOpt.Properties.Count < 1)
        {
            MessageBox.Show("Selected Object(s) have no Properties.", "No Properties", MessageBoxButton.OK, MessageBoxImage.Information);
            return;
        }

        EditPropertyOpt = new EditPropertyOpt(doc.ActiveView);
        EditPropertyOpt.EditOpt = EditOpt;
        // Selects the first condition, so EditOpt.Conditions must hold at least one entry or this
        // indexer throws.
        EditPropertyOpt.EditOpt.SelCond = EditOpt.Conditions[0];
        EditPropertyOpt.SelElemCount = EditOpt.Elems.Count;
        // OriginalOpt is read from the document for EditOpt.Elem, not taken from EditOpt, and gets
        // the same PrepareForEdit call so both objects are prepared alike.
        EditPropertyOpt.OriginalOpt = OptionTools.GetPropertyOption(doc, EditOpt.Elem, false);
        EditPropertyOpt.OriginalOpt.PrepareForEdit(doc);

        var handler = new EditPropertyOptHandler();
        var exEvent = ExternalEvent.Create(handler);
        // Unlike the selection dialogs, the handler and event are attached to the option being
        // edited, not to the window.
        EditPropertyOpt.EditOpt.m_Handler = handler;
        EditPropertyOpt.EditOpt.m_ExEvent = exEvent;
        // The window gets the path returned by GarbeRenDefaults for this document.
        EditPropertyOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        var wih = new WindowInteropHelper(EditPropertyOpt);
        wih.Owner = uiapp.MainWindowHandle;
        EditPropertyOpt.Show();
    }

    public void ShowSelTextOptDialog(UIApplication uiapp, List<TextOpt> Opts, int ElemCount)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        SelTextOpt = new SelTextOpt(doc.ActiveView);
        SelTextOpt.Opts = new System.Collections.ObjectModel.ObservableCollection<TextOpt>(Opts);
        SelTextOpt.SelElemCount = ElemCount;

        var handler = new SelTextOptHandler();
        var exEvent = ExternalEvent.Create(handler);
        SelTextOpt.m_Handler = handler;
        SelTextOpt.m_ExEvent = exEvent;

        var wih = new WindowInteropHelper(SelTextOpt);
        wih.Owner = uiapp.MainWindowHandle;
        SelTextOpt.Show();
    }

    /// <summary>
    /// Built from the document rather than a view. RefreshAll runs after the handler and event are
    /// attached and before Show, so the window opens already filled.
    /// </summary>
    public void ShowViewSectionMarkerDialog(UIApplication uiapp)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;
        ViewSectionMarker = new ViewSectionMarker(doc);
        var handler = new ViewSectionMarkerHandler();
        var exEvent = ExternalEvent.Create(handler);
        ViewSectionMarker.m_Handler = handler;
        ViewSectionMarker.m_ExEvent = exEvent;
        ViewSectionMarker.RefreshAll();
        var wih = new WindowInteropHelper(ViewSectionMarker);
        wih.Owner = uiapp.MainWindowHandle;
        ViewSectionMarker.Show();
    }

    /// <summary>
    /// Same pattern as the property editor, but with no PrepareForEdit call and no empty check;
    /// EditOpt.Conditions still needs at least one entry for the SelCond line.
    /// </summary>
    public void ShowEditTextOptDialog(UIApplication uiapp, TextOpt EditOpt)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        EditTextOpt = new EditTextOpt(doc.ActiveView);
        EditTextOpt.EditOpt = EditOpt;
        EditTextOpt.OriginalOpt = OptionTools.GetTextOption(doc, EditOpt.Elem);
        EditTextOpt.EditOpt.SelCond = EditOpt.Conditions[0];
        EditTextOpt.SelElemCount = EditOpt.Elems.Count;

        var handler = new EditTextOptHandler();
        var exEvent = ExternalEvent.Create(handler);
        EditTextOpt.EditOpt.m_Handler = handler;
        EditTextOpt.EditOpt.m_ExEvent = exEvent;
        EditTextOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        var wih = new WindowInteropHelper(EditTextOpt);
        wih.Owner = uiapp.MainWindowHandle;
        EditTextOpt.Show();
    }

    /// <summary>
    /// Uses the current selection only when it holds exactly one element of category
    /// OST_VolumeOfInterest; any other selection, such as two elements or one wall, leads to an
    /// interactive pick.
    /// </summary>
    public void ShowScopeBoxOptDialog(UIApplication uiapp)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        Autodesk.Revit.DB.Element SelScopeBox = null;
        var elemids = uidoc.Selection.GetElementIds();

        // ElementAtOrDefault(0) is safe here because Count is already known to be 1.
        if (elemids.Count == 1 && doc.GetElement(elemids.ElementAtOrDefault(0)).Category.Id.Value == (int)BuiltInCategory.OST_VolumeOfInterest)
        {
            SelScopeBox = doc.GetElement(uidoc.Selection.GetElementIds().ElementAtOrDefault(0));
        }
        else
        {
            // PickObject throws when the user cancels the pick, for example with Esc; the catch
            // then returns without opening any window.
            try
            {
                // The filter limits what the cursor can pick during the prompt.
                ISelectionFilter selFilter = new SelScopeBoxFilter();
                var reference = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Scope Box");
                SelScopeBox = doc.GetElement(reference);

                var sids = new List<ElementId>();
                sids.Add(SelScopeBox.Id);
                // Replaces the selection with the picked box, so the selection ends up matching
                // the preselected case.
                uidoc.Selection.SetElementIds(sids);
            }
            catch (Exception e)
            {
                return;
            }
        }

        // ScopeBox is set on the window's default option first, so the box is known even if no
        // stored option exists for it.
        EditScopeBoxOpt = new EditScopeBoxOpt(doc.ActiveView);
        EditScopeBoxOpt.ScopeBoxOpt.ScopeBox = SelScopeBox;

        var scopeboxoption = OptionTools.GetScopeBoxOptionForEdit(doc, SelScopeBox);

        // When a stored option is found, it replaces the default object, and OriginalScopeBoxOpt
        // is filled by a second call rather than by reusing scopeboxoption.
        if (scopeboxoption is not null)
        {
            EditScopeBoxOpt.ScopeBoxOpt = scopeboxoption;
            EditScopeBoxOpt.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, SelScopeBox);
        }

        var handler = new EditScopeBoxOptHandler();
        var exEvent = ExternalEvent.Create(handler);
        // Attached after the possible replacement above, so the handler and event land on the
        // option the window will actually use.
        EditScopeBoxOpt.ScopeBoxOpt.m_Handler = handler;
        EditScopeBoxOpt.ScopeBoxOpt.m_ExEvent = exEvent;
        EditScopeBoxOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

        var wih = new WindowInteropHelper(EditScopeBoxOpt);
        wih.Owner = uiapp.MainWindowHandle;
        EditScopeBoxOpt.Show();
    }

    /// <summary>
    /// _CloudModel is passed as its string form, "True" or "False", and the last argument is null,
    /// in contrast to the preview method below.
    /// </summary>
    public void ShowSolveProjectProgress(UIApplication uiapp, string _lspecfile, string _SolveFilePath, List<OptSel> _OptSels, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel)
    {
        SolveProjectProgress = new SolveProjectProgress(_lspecfile, _SolveFilePath, _OptSels, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel.ToString(), null);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveProjectProgress.m_Handler = handler;
        SolveProjectProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveProjectProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveProjectProgress.Show();
    }

    /// <summary>
    /// The in-place solve window gets the UI application and target document directly, along with
    /// the 3D and view-plan choices.
    /// </summary>
    public void ShowSolveInPlaceProgress(UIApplication uiapp, Autodesk.Revit.DB.Document _doc, string _lspecfile, List<OptSel> _OptSels, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
    {
        SolveInPlaceProgress = new SolveInPlaceProgress(uiapp, _doc, _lspecfile, _OptSels, _3D, _3D_Active, _3D_SelViews, _3D_Plans, _ViewPlans);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveInPlaceProgress.m_Handler = handler;
        SolveInPlaceProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveInPlaceProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveInPlaceProgress.Show();
    }

    /// <summary>
    /// Same as ShowSolveInPlaceProgress, but the window receives a list of elements in place of
    /// option selections.
    /// </summary>
    public void ShowSolveInPlacePartialProgress(UIApplication uiapp, Autodesk.Revit.DB.Document _doc, string _lspecfile, List<Autodesk.Revit.DB.Element> SelElems, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans)
    {
        SolveInPlaceProgressPartial = new SolveInPlaceProgressPartial(uiapp, _doc, _lspecfile, SelElems, _3D, _3D_Active, _3D_SelViews, _3D_Plans, _ViewPlans);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveInPlaceProgressPartial.m_Handler = handler;
        SolveInPlaceProgressPartial.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveInPlaceProgressPartial);
        wih.Owner = uiapp.MainWindowHandle;
        SolveInPlaceProgressPartial.Show();
    }

    /// <summary>
    /// No handler or event is made here; the window gets uiapp and a SolveRequest value instead.
    /// This and the edit variant share the SolveMultiFamilyProgress field, and a new solve passes
    /// null original data.
    /// </summary>
    public void ShowMultiFamilyProgress(UIApplication uiapp, List<UnitTabViewModel> units, GarbeRen.Common.ViewModels.GeneralTabViewModel generalInfo)
    {
        SolveMultiFamilyProgress = new SolveMultiFamilyProgress(uiapp, units, generalInfo, Common.Models.SolveRequest.SolveMultiFamily, null);
        var wih = new WindowInteropHelper(SolveMultiFamilyProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultiFamilyProgress.Show();
    }

    /// <summary>
    /// Passes EditMultiFamily and the prior data, so the same window type runs as an edit of an
    /// existing result.
    /// </summary>
    public void ShowEditMultiFamilyProgress(UIApplication uiapp, List<UnitTabViewModel> units, GarbeRen.Common.ViewModels.GeneralTabViewModel generalInfo, MultiFamilySolveData originalData)
    {
        SolveMultiFamilyProgress = new SolveMultiFamilyProgress(uiapp, units, generalInfo, Common.Models.SolveRequest.EditMultiFamily, originalData);
        var wih = new WindowInteropHelper(SolveMultiFamilyProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultiFamilyProgress.Show();
    }

    /// <summary>
    /// Only the UI application and document are passed in.
    /// </summary>
    public void ShowReverseSolveInPlaceProgress(UIApplication uiapp, Autodesk.Revit.DB.Document _doc)
    {
        ReverseSolveInPlaceProgress = new ReverseSolveInPlaceProgress(uiapp, _doc);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        ReverseSolveInPlaceProgress.m_Handler = handler;
        ReverseSolveInPlaceProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(ReverseSolveInPlaceProgress);
        wih.Owner = uiapp.MainWindowHandle;
        ReverseSolveInPlaceProgress.Show();
    }

    /// <summary>
    /// The count comes from the current length of APSTools.CloudModelUploadList, read once when the
    /// window is built.
    /// </summary>
    public void ShowProgress(UIApplication uiapp)
    {
        SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(APSTools.CloudModelUploadList.Count);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveMultipleProjectsProgress.m_Handler = handler;
        SolveMultipleProjectsProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveMultipleProjectsProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultipleProjectsProgress.Show();
    }

    /// <summary>
    /// Same window type and field as ShowProgress, but the count is given by the caller.
    /// </summary>
    public void ShowUploadingProgress(UIApplication uiapp, int count)
    {
        SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(count);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveMultipleProjectsProgress.m_Handler = handler;
        SolveMultipleProjectsProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveMultipleProjectsProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultipleProjectsProgress.Show();
    }

    public void ShowSolveMultipleProjectsProgress(UIApplication uiapp, string _lspecfile, List<OptSel> _OptSels, List<RevitProjectFile> _SelProjectFiles, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel)
    {
        // SolveMultipleProjects tells the shared window type which job to run;
        // ShowSolveLotProgress uses the same field with SolveLot.
        SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(_lspecfile, _OptSels, _SelProjectFiles, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel, Common.Models.SolveRequest.SolveMultipleProjects);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveMultipleProjectsProgress.m_Handler = handler;
        SolveMultipleProjectsProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveMultipleProjectsProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultipleProjectsProgress.Show();
    }

    /// <summary>
    /// Preview calls the nine-argument constructor: solve path empty, FBX, IFC, Xray and routines
    /// forced false, and the scope box options last in place of the cloud flag.
    /// </summary>
    public void ShowPreviewSolveProgress(UIApplication uiapp, string _lspecfile, List<OptSel> _OptSels, bool _Mirror, List<ScopeBoxOpt> ScopeBoxOpts)
    {
        SolveProjectProgress = new SolveProjectProgress(_lspecfile, "", _OptSels, false, false, false, _Mirror, false, ScopeBoxOpts);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveProjectProgress.m_Handler = handler;
        SolveProjectProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveProjectProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveProjectProgress.Show();
    }

    public void ShowSolveOptionSetsProgress(UIApplication uiapp, string _lspecfile, List<OptSet> _OptSets, List<RevitProjectFile> _SelProjectFiles, List<ViewModel> _ExportViews, bool _ExportFBX, bool _ExportIFC, bool _ExportXray, bool _Mirror, bool _ExecRoutines, bool _CloudModel, string outputCategory = null, bool exportPdf = false)
    {
        // The optional output category and PDF flag are forwarded by name, so their defaults of
        // null and false reach the constructor unchanged.
        SolveOptionSetsProgress = new SolveOptionSetsProgress(_lspecfile, _OptSets, _SelProjectFiles, _ExportViews, _ExportFBX, _ExportIFC, _ExportXray, _Mirror, _ExecRoutines, _CloudModel, outputCategory: outputCategory, exportPdf: exportPdf);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveOptionSetsProgress.m_Handler = handler;
        SolveOptionSetsProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveOptionSetsProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveOptionSetsProgress.Show();
    }

    public void ShowSolveLotProgress (UIApplication uiapp, DispatchNote _dn)
    {
        // A lot solve is driven by the dispatch note in place of separate option and file lists.
        SolveMultipleProjectsProgress = new SolveMultipleProjectsProgress(_dn, Common.Models.SolveRequest.SolveLot);
        var handler = new SolveHandler();
        var exEvent = ExternalEvent.Create(handler);
        SolveMultipleProjectsProgress.m_Handler = handler;
        SolveMultipleProjectsProgress.m_ExEvent = exEvent;
        var wih = new WindowInteropHelper(SolveMultipleProjectsProgress);
        wih.Owner = uiapp.MainWindowHandle;
        SolveMultipleProjectsProgress.Show();
    }

    /// <summary>
    /// The handler and event are created first because the view model takes them in its
    /// constructor.
    /// </summary>
    public void ShowEditDetailBubble(UIApplication uiapp)
    {
        var uidoc = uiapp.ActiveUIDocument;
        var doc = uidoc.Document;

        var handler = new EditDetailBubbleHandler();
        var exEvent = ExternalEvent.Create(handler);

        var vm = new EditDetailBubbleViewModel(doc, handler, exEvent, false);
        // No selected bubbles in the view model means no window is built, and EditDetailBubble
        // keeps its old value.
        if (vm.SelBubbles.Count < 1) return;

        EditDetailBubble = new EditDetailBubble(vm);

        var wih = new WindowInteropHelper(EditDetailBubble);
        wih.Owner = uiapp.MainWindowHandle;
        EditDetailBubble.Show();
    }

    public void ShowReviewDetailAssociations (UIApplication uiapp, Autodesk.Revit.DB.Document sourceDoc, Autodesk.Revit.DB.Document destinationDoc, List<Autodesk.Revit.DB.AnnotationSymbol> bubbles, List<Viewport> viewPorts)
    {
        var revDetailAssociationHandler = new ReviewDetailAssociationsHandler();
        var revDetailAssociationExEvent = ExternalEvent.Create(revDetailAssociationHandler);

        // The view model receives both documents, the bubbles, the viewports, and the handler and
        // event.
        var vm = new ReviewDetailAssociationsViewModel(sourceDoc, destinationDoc, bubbles, viewPorts, revDetailAssociationHandler, revDetailAssociationExEvent);

        ReviewDetailAssociations = new ReviewDetailAssociations(vm);

        var wih = new WindowInteropHelper(ReviewDetailAssociations);
        wih.Owner = uiapp.MainWindowHandle;
        ReviewDetailAssociations.Show();
    }

    public void ShowDetailBrowser(UIApplication uiapp, Autodesk.Revit.DB.Document sourceDoc, Autodesk.Revit.DB.Document destinationDoc)
    {
        // While DetailBrowser still holds a window, further calls do nothing, so only one browser
        // is opened from here.
        if (DetailBrowser is not null) return;

        var uidoc = uiapp.ActiveUIDocument;
        
        // Unlike the other handlers, this one is built with the source and destination documents,
        // which the view model also receives.
        var detailBrowserHandler = new DetailBrowserHandler(sourceDoc, destinationDoc);
        var detailBrowserEvent = ExternalEvent.Create(detailBrowserHandler);

        
        var dbvm = new DetailBrowserViewModel(sourceDoc, destinationDoc, detailBrowserHandler, detailBrowserEvent);

        DetailBrowser = new DetailBrowser(dbvm);
        var window_helper = new WindowInteropHelper(DetailBrowser);
        window_helper.Owner = uiapp.MainWindowHandle;
        DetailBrowser.Show();
    }
}
