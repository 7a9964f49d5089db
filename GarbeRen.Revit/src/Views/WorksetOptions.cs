/*
 * A WPF window that lists a Revit document's worksets and lets the user edit the rule attached to
 * one of them. The constructor loads every workset into Worksets, and FilterWorksets then builds
 * WorksetsFiltered from the kinds whose Show flags are set, sorted by name; clicking a show option
 * reruns that filter. Double-clicking a row or running EditWorksetOptionCommand opens an
 * EditObjectOpt dialog. On OK, the edited rule is copied to the matching workset, all worksets are
 * saved, and the list is reloaded from the document and filtered again.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

[DesignerGenerated()]
public partial class WorksetOptions : Window
{
    public string lspecFile;
    /// <summary>
    /// The document that worksets are read from and saved to; it is set in the constructor before
    /// anything is loaded.
    /// </summary>
    public Document doc;

    #region Dependency Properties

    /// <summary>
    /// Worksets holds every workset of the document, and WorksetsFiltered holds the subset chosen
    /// by the Show flags.
    /// </summary>
    public static readonly DependencyProperty WorksetsProperty = DependencyProperty.Register("Worksets", typeof(System.Collections.ObjectModel.ObservableCollection<WorksetModel>), typeof(WorksetOptions));
    public static readonly DependencyProperty WorksetsFilteredProperty = DependencyProperty.Register("WorksetsFiltered", typeof(System.Collections.ObjectModel.ObservableCollection<WorksetModel>), typeof(WorksetOptions));

    public System.Collections.ObjectModel.ObservableCollection<WorksetModel> Worksets
    {
        get => (System.Collections.ObjectModel.ObservableCollection<WorksetModel>)GetValue(WorksetsProperty);
        set => SetValue(WorksetsProperty, value);
    }

    public System.Collections.ObjectModel.ObservableCollection<WorksetModel> WorksetsFiltered
    {
        get => (System.Collections.ObjectModel.ObservableCollection<WorksetModel>)GetValue(WorksetsFilteredProperty);
        set => SetValue(WorksetsFilteredProperty, value);
    }

    /// <summary>
    /// These are registered without metadata, so all four flags start false; the constructor then
    /// turns on only ShowUserWorksets.
    /// </summary>
    public static readonly DependencyProperty ShowFamilyWorksetsProperty = DependencyProperty.Register("ShowFamilyWorksets", typeof(bool), typeof(WorksetOptions));
    public static readonly DependencyProperty ShowViewWorksetsProperty = DependencyProperty.Register("ShowViewWorksets", typeof(bool), typeof(WorksetOptions));
    public static readonly DependencyProperty ShowUserWorksetsProperty = DependencyProperty.Register("ShowUserWorksets", typeof(bool), typeof(WorksetOptions));
    public static readonly DependencyProperty ShowStandardWorksetsProperty = DependencyProperty.Register("ShowStandardWorksets", typeof(bool), typeof(WorksetOptions));

    public bool ShowFamilyWorksets
    {
        get => Conversions.ToBoolean(GetValue(ShowFamilyWorksetsProperty));
        set => SetValue(ShowFamilyWorksetsProperty, value);
    }

    public bool ShowViewWorksets
    {
        get => Conversions.ToBoolean(GetValue(ShowViewWorksetsProperty));
        set => SetValue(ShowViewWorksetsProperty, value);
    }

    public bool ShowUserWorksets
    {
        get => Conversions.ToBoolean(GetValue(ShowUserWorksetsProperty));
        set => SetValue(ShowUserWorksetsProperty, value);
    }

    public bool ShowStandardWorksets
    {
        get => Conversions.ToBoolean(GetValue(ShowStandardWorksetsProperty));
        set => SetValue(ShowStandardWorksetsProperty, value);
    }

    #endregion

    #region Events

    private void ShowWorksets_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug("WorksetOptions.ShowWorksets_Click");
        FilterWorksets();
    }

    #endregion

    #region Routines

    /// <summary>
    /// A workset is kept only when its kind is one of the four handled kinds and that kind's flag
    /// is true; for example, with only ShowUserWorksets set, family and view worksets are dropped.
    /// A new collection is assigned instead of editing the old one, so the property change reaches
    /// any bindings.
    /// </summary>
    private void FilterWorksets()
    {
        Logger.LogDebug("WorksetOptions.FilterWorksets");
        var listFiltered = new List<WorksetModel>();
        // Worksets must already be set here, which the constructor ensures before its first call.
        foreach (var wsmTmp in Worksets)
            if ((wsmTmp.Workset.Kind == WorksetKind.FamilyWorkset && ShowFamilyWorksets)
                || (wsmTmp.Workset.Kind == WorksetKind.ViewWorkset && ShowViewWorksets)
                || (wsmTmp.Workset.Kind == WorksetKind.StandardWorkset && ShowStandardWorksets)
                || (wsmTmp.Workset.Kind == WorksetKind.UserWorkset && ShowUserWorksets))
                listFiltered.Add(wsmTmp);

        WorksetsFiltered = new System.Collections.ObjectModel.ObservableCollection<WorksetModel>(listFiltered.OrderBy(wsmTmp => wsmTmp.Workset.Name));
    }

    #endregion

    #region Edit Option

    private void dgWorksets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug("WorksetOptions.dgWorksets_MouseDoubleClick");
        // Editing needs a selected row, because EditWorksetOption casts the selected item.
        if (dgWorksets.SelectedItem != null)
            EditWorksetOption();
    }

    private void EditWorksetOption()
    {
        Logger.LogDebug("WorksetOptions.EditWorksetOption");
        try
        {
            // The UIDocument is only used to reach the Revit main window handle that owns the
            // dialog.
            var uidoc = new Autodesk.Revit.UI.UIDocument(doc);
            var uiapp = uidoc.Application;
            var workset = (WorksetModel)dgWorksets.SelectedItem;
            // Display the dialog box for editing the object option.
            var dlgOption = new EditObjectOpt(doc.ActiveView);
            dlgOption.Title = "Workset Option : " + workset.Workset.Name;
            dlgOption.ShowSelectedObjectCount = false;
            dlgOption.IsModalDialog = true;
            dlgOption.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Two separate ObjectOpt objects start from the workset's current rule: one is passed
            // as EditOpt and the other as OriginalOpt.
            var optTmp = new ObjectOpt();
            optTmp.Rule = workset.Rule;
            var origOpt = new ObjectOpt();
            origOpt.Rule = workset.Rule;
            dlgOption.EditOpt = optTmp;
            dlgOption.OriginalOpt = origOpt;
            dlgOption.SelElemCount = 1;
            var winHelp = new System.Windows.Interop.WindowInteropHelper(dlgOption);
            // Making Revit's main window the owner keeps the modal dialog attached to it.
            winHelp.Owner = uiapp.MainWindowHandle;
            if (dlgOption.ShowDialog() == true)
            {
                // Worksets are matched by the integer value of their Id rather than by reference.
                // Only the first match is updated, and if none matches, the save below still runs.
                var wslist = Worksets.Where(wsmTmp => wsmTmp.Workset.Id.IntegerValue == workset.Workset.Id.IntegerValue);
                if (wslist.Count() > 0)
                    wslist.ElementAtOrDefault(0).Rule = dlgOption.EditOpt.Rule;
                var errMsg = "";
                // errMsg is filled by reference but is not checked afterward.
                OptionTools.SaveWorksetOptions(doc, Worksets.ToList(), ref errMsg);
                // Reloading after the save rebuilds the list from the document, so rules are shown
                // as they were stored.
                Worksets = new System.Collections.ObjectModel.ObservableCollection<WorksetModel>(ProjectTools.GetWorksets(doc));
                FilterWorksets();
            }
        }
        catch (Exception ex)
        {
            // Any failure while editing is reported in an error dialog and logged, and the window
            // stays open.
            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing workset option");
            Logger.LogError("EditWorksetOption", ex);
        }
    }

    public System.Windows.Input.ICommand EditWorksetOptionCommand
    {
        get
        {
            // Each read creates a new RelayCommand, and it is only enabled while a row is
            // selected.
            return new Helpers.RelayCommand(EditWorksetOptionCommand_Execute, EditWorksetOptionCommand_CanExecute);
        }
    }

    private bool EditWorksetOptionCommand_CanExecute(object obj)
    {
        if (dgWorksets.SelectedItem == null)
            return false;
        return true;
    }

    private void EditWorksetOptionCommand_Execute(object obj)
    {
        Logger.LogDebug("WorksetOptions.EditWorksetOptionCommand_Execute");
        EditWorksetOption();
    }

    #endregion

    #region Constructors

    public WorksetOptions(Document _doc)
    {
        // InitializeComponent must run first so that dgWorksets exists. The document is then
        // stored before the worksets are loaded and filtered, and the DataContext is set last.
        InitializeComponent();
        doc = _doc;
        ShowUserWorksets = true;
        Worksets = new System.Collections.ObjectModel.ObservableCollection<WorksetModel>(ProjectTools.GetWorksets(doc));
        FilterWorksets();
        DataContext = this;
    }

    #endregion
}
