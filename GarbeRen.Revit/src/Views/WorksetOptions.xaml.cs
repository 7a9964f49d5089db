/*
 * Code-behind for a WPF window that lists the worksets of a Revit document, filters them by kind
 * and lets the user edit a rule stored for each workset. The constructor loads the full list into
 * Worksets and builds the sorted, filtered WorksetsFiltered from it using four kind flags. A
 * double-click or the edit command opens a modal EditObjectOpt dialog for the selected row. When
 * that dialog returns true, the rule is copied onto the matching workset, the whole list is saved,
 * reloaded from the document and filtered again.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Threading;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.ExtensibleStorage;
using Newtonsoft.Json.Linq;
using Path = System.IO.Path;
using Clipboard = System.Windows.Clipboard;
using Rectangle = System.Windows.Shapes.Rectangle;
using GarbeRen.Common;
using GarbeRen.Logging;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class WorksetOptions : Window
    {
        public string lspecFile;
        /// <summary>
        /// Document given to the constructor; the worksets are loaded from it, edited for it and
        /// saved back to it.
        /// </summary>
        public Document doc;

        /// <summary>
        /// Holds the full, unfiltered workset list that FilterWorksets reads from; it is replaced
        /// with a fresh collection after every save.
        /// </summary>
        public static readonly DependencyProperty WorksetsProperty =
            DependencyProperty.Register(
                "Worksets",
                typeof(ObservableCollection<WorksetModel>),
                typeof(WorksetOptions));

        /// <summary>
        /// Holds the sorted subset shown in the grid; each filter run assigns a new collection
        /// rather than changing the old one.
        /// </summary>
        public static readonly DependencyProperty WorksetsFilteredProperty =
            DependencyProperty.Register(
                "WorksetsFiltered",
                typeof(ObservableCollection<WorksetModel>),
                typeof(WorksetOptions));

        /// <summary>
        /// These four flags are registered without metadata, so each defaults to false; the
        /// constructor turns on only the user kind.
        /// </summary>
        public static readonly DependencyProperty ShowFamilyWorksetsProperty =
            DependencyProperty.Register(
                "ShowFamilyWorksets",
                typeof(bool),
                typeof(WorksetOptions));

        public static readonly DependencyProperty ShowViewWorksetsProperty =
            DependencyProperty.Register(
                "ShowViewWorksets",
                typeof(bool),
                typeof(WorksetOptions));

        public static readonly DependencyProperty ShowUserWorksetsProperty =
            DependencyProperty.Register(
                "ShowUserWorksets",
                typeof(bool),
                typeof(WorksetOptions));

        public static readonly DependencyProperty ShowStandardWorksetsProperty =
            DependencyProperty.Register(
                "ShowStandardWorksets",
                typeof(bool),
                typeof(WorksetOptions));

        public ObservableCollection<WorksetModel> Worksets
        {
            get { return (ObservableCollection<WorksetModel>)GetValue(WorksetsProperty); }
            set { SetValue(WorksetsProperty, value); }
        }

        public ObservableCollection<WorksetModel> WorksetsFiltered
        {
            get { return (ObservableCollection<WorksetModel>)GetValue(WorksetsFilteredProperty); }
            set { SetValue(WorksetsFilteredProperty, value); }
        }

        public bool ShowFamilyWorksets
        {
            // GetValue returns an object, so the value is converted to bool here.
            get { return Conversions.ToBoolean(GetValue(ShowFamilyWorksetsProperty)); }
            set { SetValue(ShowFamilyWorksetsProperty, value); }
        }

        public bool ShowViewWorksets
        {
            get { return Conversions.ToBoolean(GetValue(ShowViewWorksetsProperty)); }
            set { SetValue(ShowViewWorksetsProperty, value); }
        }

        public bool ShowUserWorksets
        {
            get { return Conversions.ToBoolean(GetValue(ShowUserWorksetsProperty)); }
            set { SetValue(ShowUserWorksetsProperty, value); }
        }

        public bool ShowStandardWorksets
        {
            get { return Conversions.ToBoolean(GetValue(ShowStandardWorksetsProperty)); }
            set { SetValue(ShowStandardWorksetsProperty, value); }
        }

        /// <summary>
        /// Runs the filter again with the current values of the four kind flags.
        /// </summary>
        private void ShowWorksets_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(WorksetOptions)}.{nameof(ShowWorksets_Click)}");
            FilterWorksets();
        }

        private void FilterWorksets()
        {
            Logger.LogDebug($"{nameof(WorksetOptions)}.{nameof(FilterWorksets)}");
            var tempWorksets = new List<WorksetModel>();

            foreach (WorksetModel wsmTmp in Worksets)
            {
                // A workset is kept only when its kind matches a flag that is on, so any kind
                // outside these four never appears. For example, a family workset is skipped while
                // ShowFamilyWorksets is false, even if ShowUserWorksets is true.
                if ((wsmTmp.Workset.Kind == WorksetKind.FamilyWorkset && ShowFamilyWorksets) || (wsmTmp.Workset.Kind == WorksetKind.ViewWorkset && ShowViewWorksets) || (wsmTmp.Workset.Kind == WorksetKind.StandardWorkset && ShowStandardWorksets) || (wsmTmp.Workset.Kind == WorksetKind.UserWorkset && ShowUserWorksets))
                    tempWorksets.Add(wsmTmp);
            }

            // Rows are sorted by workset name, so "Level 1" is listed before "Shared Levels".
            WorksetsFiltered = new ObservableCollection<WorksetModel>(tempWorksets.OrderBy(wsmTmp => wsmTmp.Workset.Name));
        }

        private void dgWorksets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(WorksetOptions)}.{nameof(dgWorksets_MouseDoubleClick)}");
            // Double-clicking with no row selected does nothing.
            if (dgWorksets.SelectedItem != null) EditWorksetOption();
        }

        private void EditWorksetOption()
        {
            Logger.LogDebug($"{nameof(WorksetOptions)}.{nameof(EditWorksetOption)}");
            try
            {
                // A UIDocument is built here only to get the application whose main window handle
                // owns the dialog.
                var uiDoc = new UIDocument(doc);
                var uiRevitApp = uiDoc.Application;
                var workset = (WorksetModel)dgWorksets.SelectedItem;
                var wdw = new EditObjectOpt(doc.ActiveView);
                wdw.Title = "Workset Option : " + workset.Workset.Name;
                wdw.ShowSelectedObjectCount = false;
                wdw.IsModalDialog = true;
                wdw.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                ObjectOpt editOpt = new ObjectOpt();
                editOpt.Rule = workset.Rule;
                // The editor gets a working copy and a baseline object, and both start from the
                // workset's current Rule.
                ObjectOpt originalOpt = new ObjectOpt();
                originalOpt.Rule = workset.Rule;
                wdw.EditOpt = editOpt;
                wdw.OriginalOpt = originalOpt;
                wdw.SelElemCount = 1;
                // Making Revit's main window the owner keeps the modal dialog attached to Revit.
                var mainWindowPtr = new System.Windows.Interop.WindowInteropHelper(wdw);
                mainWindowPtr.Owner = uiRevitApp.MainWindowHandle;
                if (wdw.ShowDialog() == true)
                {
                    // The edited workset is looked up in the full list by its integer id, so the
                    // rule is written to the entry in Worksets that gets saved.
                    var matchingWorksets = (from wsm in Worksets
                                            where wsm.Workset.Id.IntegerValue == workset.Workset.Id.IntegerValue
                                            select wsm);

                    // If no workset has that id, the edited rule is dropped, but the save below
                    // still runs.
                    if (matchingWorksets.ToList().Count() > 0) matchingWorksets.ElementAtOrDefault(0).Rule = wdw.EditOpt.Rule;
                    string errMsg = "";
                    // The whole list is saved, not only the edited workset; errMsg receives any
                    // message from the save through ref.
                    OptionTools.SaveWorksetOptions(doc, Worksets.ToList(), ref errMsg);
                    // The list is reloaded from the document so it shows what was stored, and then
                    // filtered again because WorksetsFiltered still holds the old objects.
                    Worksets = new ObservableCollection<WorksetModel>(ProjectTools.GetWorksets(doc));
                    FilterWorksets();
                }
            }
            catch (Exception ex)
            {
                // Any failure in the dialog or the save is logged and reported here instead of
                // being passed on to the caller.
                var sMsg = "editing workset option";
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel(sMsg);
                Logger.LogError("EditWorksetOption", ex);
            }
        }

        public ICommand EditWorksetOptionCommand
        {
            get
            {
                // Each read of this property creates a new RelayCommand.
                return new RelayCommand(
                    new Action<object>(EditWorksetOptionCommand_Execute),
                    new Predicate<object>(EditWorksetOptionCommand_CanExecute));
            }
        }

        private bool EditWorksetOptionCommand_CanExecute(object obj)
        {
            // The command is enabled only while a grid row is selected.
            if (dgWorksets.SelectedItem == null) return false;
            else
            {
                return true;
            }
        }

        private void EditWorksetOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(WorksetOptions)}.{nameof(EditWorksetOptionCommand_Execute)}");
            EditWorksetOption();
        }

        public WorksetOptions(Document _doc)
        {
            this.InitializeComponent();
            this.doc = _doc;
            // This is set before the first filter, so the window opens showing only user worksets.
            ShowUserWorksets = true; // default option
            Worksets = new ObservableCollection<WorksetModel>(ProjectTools.GetWorksets(doc));
            FilterWorksets();
            // DataContext is set last, after the collections have been filled, so the bindings
            // find them.
            this.DataContext = this;
        }
    }
}
