/*
 * Hosts the Revit dockable pane that edits a catalogue of option groups, option selections, option
 * packages and option sets. Catalogue edits run at once on the UI thread, through GarbeRenXml and
 * EditOptionTools, against the path in lspecFile. Work that must touch the Revit model goes to
 * m_Handler instead: the code sets its dpEditOptions, request and arguments, then calls
 * m_ExEvent.Raise, and most requests set WaitingForRevit to true first. Most commands end in
 * RefreshAll, which itself goes through the external event, while option-set edits call
 * ReloadOptSets, which re-reads only the sets from the file. Changing DocPath triggers RefreshAll,
 * so m_Handler and m_ExEvent must be assigned before DocPath is set.
 */
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.QcOptionSets.ViewModels;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using GarbeRen.Common.Views;
using IO = System.IO;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public class EditOptionsPanel : Page, IDockablePaneProvider, IComponentConnector, IStyleConnector
    {

        #region Dockable Pane Setup

        /// <summary>
        /// Revit calls this while registering the pane. It hands over this page as the pane content
        /// and gives the pane an initial dock position on the left.
        /// </summary>
        public void SetupDockablePane(DockablePaneProviderData data)
        {
            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState();
            data.InitialState.DockPosition = DockPosition.Left;
        }

        /// <summary>
        /// Receives the request type and its arguments before each m_ExEvent.Raise. This panel
        /// writes FindRule, ReplaceRule, OldOptSet/NewOptSet, OldOptSets/NewOptSets and
        /// InitAutoGenerateCode on it, and sets dpEditOptions to this before every raise.
        /// </summary>
        public EditOptionPanelHandler m_Handler;

        /// <summary>
        /// External event that runs m_Handler in Revit's API context. Raise only queues the
        /// handler, so code after a Raise call runs before the handler does.
        /// </summary>
        public ExternalEvent m_ExEvent;

        /// <summary>
        /// Backing fields for the three tree views. Connect assigns them through the tvOptions,
        /// tvOptionPackages and tvOptSets properties when the markup loads.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("tvOptions")]
        private TreeView _tvOptions;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("tvOptionPackages")]
        private TreeView _tvOptionPackages;

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("tvOptSets")]
        private TreeView _tvOptSets;

        /// <summary>
        /// Set by InitializeComponent, and by Connect for unmatched ids, so the markup is loaded at
        /// most once per instance.
        /// </summary>
        private bool _contentLoaded;

        #endregion

        #region DependencyProperties

        /// <summary>
        /// Set to true whenever a request is queued for Revit. Within this class it goes back to
        /// false only in BatchEditAddRemoveOption, when no rename is queued.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditOptionsPanel));
        public bool WaitingForRevit
        {
            get
            {
                return (bool)GetValue(WaitingForRevitProperty);
            }
            set
            {
                SetValue(WaitingForRevitProperty, value);
            }
        }

        /// <summary>
        /// Path of the catalogue file that every GarbeRenXml and EditOptionTools call on this panel
        /// reads and writes.
        /// </summary>
        public static readonly DependencyProperty lspecFileProperty = DependencyProperty.Register("lspecFile", typeof(string), typeof(EditOptionsPanel));
        public string lspecFile
        {
            get
            {
                return (string)GetValue(lspecFileProperty);
            }
            set
            {
                SetValue(lspecFileProperty, value);
            }
        }

        /// <summary>
        /// Registered with a change callback, so assigning a different value queues a full refresh
        /// through Revit; assigning the same value does not.
        /// </summary>
        public static readonly DependencyProperty DocPathProperty = DependencyProperty.Register("DocPath", typeof(string), typeof(EditOptionsPanel),
            new FrameworkPropertyMetadata(new PropertyChangedCallback(OnDocPathChanged)));

        public string DocPath
        {
            get
            {
                return (string)GetValue(DocPathProperty);
            }
            set
            {
                SetValue(DocPathProperty, value);
            }
        }

        /// <summary>
        /// Static callback required by the dependency property system. It recovers the panel
        /// instance from d and delegates to RefreshAll.
        /// </summary>
        private static void OnDocPathChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {

            EditOptionsPanel ctrl = (EditOptionsPanel)d;
            ctrl.RefreshAll();
        }

        /// <summary>
        /// Option groups shown in tvOptions. They also supply names for new grouping levels in
        /// AddOptSetGroupCommand_Execute and decide whether AddOptSelCommand and
        /// AddOptSetGroupCommand are enabled.
        /// </summary>
        public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(EditOptionsPanel));
        public ObservableCollection<OptGroup> OptGroups
        {
            get
            {
                return (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
            }
            set
            {
                SetValue(OptGroupsProperty, value);
            }
        }

        /// <summary>
        /// Package groups shown in tvOptionPackages; AddOptPackageCommand is disabled while this
        /// collection is empty.
        /// </summary>
        public static readonly DependencyProperty OptPackageGroupsProperty = DependencyProperty.Register("OptPackageGroups", typeof(ObservableCollection<OptPackageGroup>), typeof(EditOptionsPanel));
        public ObservableCollection<OptPackageGroup> OptPackageGroups

        {
            get
            {
                return (ObservableCollection<OptPackageGroup>)GetValue(OptPackageGroupsProperty);
            }
            set
            {
                SetValue(OptPackageGroupsProperty, value);
            }
        }

        /// <summary>
        /// Flat list of all option sets, replaced wholesale by ReloadOptSets. The batch commands
        /// read IsSelected from here, while the delete, copy and bulk-edit-selected commands read
        /// the selection from OptSetsGrouped.
        /// </summary>
        public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(EditOptionsPanel));
        public ObservableCollection<OptSet> OptSets

        {
            get
            {
                return (ObservableCollection<OptSet>)GetValue(OptSetsProperty);
            }
            set
            {
                SetValue(OptSetsProperty, value);
            }
        }

        /// <summary>
        /// Root of the grouped option-set tree. ReloadOptSets calls BuildOptSetTree on this object
        /// rather than assigning a new one.
        /// </summary>
        public static readonly DependencyProperty OptSetsGroupedProperty = DependencyProperty.Register("OptSetsGrouped", typeof(OptSetGroup), typeof(EditOptionsPanel));
        public OptSetGroup OptSetsGrouped

        {
            get
            {
                return (OptSetGroup)GetValue(OptSetsGroupedProperty);
            }
            set
            {
                SetValue(OptSetsGroupedProperty, value);
            }
        }

        /// <summary>
        /// Grouping levels passed to BuildOptSetTree. The add and remove level commands append and
        /// remove entries only at the end, and AddOptSetGroupCommand stops adding once the count
        /// reaches OptGroups.Count.
        /// </summary>
        public static readonly DependencyProperty OptSetGroupsProperty = DependencyProperty.Register("OptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(EditOptionsPanel));
        public ObservableCollection<OptGroup> OptSetGroups

        {
            get
            {
                return (ObservableCollection<OptGroup>)GetValue(OptSetGroupsProperty);
            }
            set
            {
                SetValue(OptSetGroupsProperty, value);
            }
        }

        /// <summary>
        /// Starts false in the constructor and is the only condition checked by
        /// SyncPipelineOptsCommand_CanExecute.
        /// </summary>
        public static readonly DependencyProperty IsPipelineEnabledProperty = DependencyProperty.Register("IsPipelineEnabled", typeof(bool), typeof(EditOptionsPanel));
        public bool IsPipelineEnabled

        {
            get { return (bool)GetValue(IsPipelineEnabledProperty); }
            set { SetValue(IsPipelineEnabledProperty, value); }
        }

        public static readonly DependencyProperty IsRepathProperty = DependencyProperty.Register("IsRepath", typeof(bool), typeof(EditOptionsPanel));
        public bool IsRepath
        {
            get { return (bool)GetValue(IsRepathProperty); }
            set { SetValue(IsRepathProperty, value); }
        }

        /// <summary>
        /// Created in the constructor with a null argument and exposed for binding.
        /// </summary>
        public static readonly DependencyProperty QcViewModelProperty = DependencyProperty.Register("QcViewModel", typeof(QcOptionSetsViewModel), typeof(EditOptionsPanel));
        public QcOptionSetsViewModel QcViewModel

        {
            get
            {
                return (QcOptionSetsViewModel)GetValue(QcViewModelProperty);
            }
            set
            {
                SetValue(QcViewModelProperty, value);
            }
        }


        #endregion

        #region Methods

        /// <summary>
        /// Reloads nothing itself: it marks the panel as waiting, tags the handler with
        /// RefreshMainPage and queues the external event. The trees change only after Revit runs
        /// the handler, so code right after this call still sees the old collections.
        /// </summary>
        public void RefreshAll()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            WaitingForRevit = true;
            m_Handler.dpEditOptions = this;
            m_Handler.request = EditOptionsPanelRequest.RefreshMainPage;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Hooked to both Checked and Unchecked of the check boxes in the option tree. It passes
        /// the toggled control and the whole OptGroups collection to EvalSelections.EvalOptions.
        /// </summary>
        public void tvOptions_Checked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EvalSelections.EvalOptions(sender, OptGroups, false);
        }

        /// <summary>
        /// SelectedItem may be a group, a selection or null. EditOpt ignores anything that is
        /// neither, so a double click with nothing selected does nothing.
        /// </summary>
        private void tvOptions_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            var css = (TreeView)sender;
            object item = css.SelectedItem;
            EditOpt(item);
        }

        /// <summary>
        /// Hooked to both Checked and Unchecked in the package tree, passing the control and all
        /// package groups to EvalSelections.EvalOptionPackages.
        /// </summary>
        public void tvOptionPackages_Checked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EvalSelections.EvalOptionPackages(sender, OptPackageGroups);
        }

        /// <summary>
        /// EditPackage refreshes even when SelectedItem is null or of another type.
        /// </summary>
        private void tvOptionPackages_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            var css = (TreeView)sender;
            object item = css.SelectedItem;
            EditPackage(item);
        }

        /// <summary>
        /// Opens the edit dialog for an unlinked group or selection and writes follow-up changes
        /// into the catalogue. It ends with either a Revit find/replace request or a refresh.
        /// Linked items are left alone, and in that case no refresh happens either.
        /// </summary>
        private void EditOpt(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptGroup)
            {
                OptGroup optGroup = (OptGroup)obj;

                if (!optGroup.IsLinked)
                {
                    // The return value is treated as the group after editing. Its Code is
                    // dereferenced below whenever the old code is non-empty.
                    OptGroup newOptGroup = EditOptionTools.EditOptGroup(optGroup, lspecFile, true);

                    // Both codes are lowered before a case-sensitive compare, so only a change
                    // beyond letter case counts: 'ext' to 'EXT' is no change, 'ext' to 'ext2' is.
                    // A group with an empty or null code goes straight to a refresh.
                    if (!string.IsNullOrEmpty(optGroup.Code) && string.Compare(optGroup.Code.ToLower(), newOptGroup.Code.ToLower(), false) != 0)
                    {
                        // Catalogue rules are rewritten using lower-cased codes wrapped in
                        // temporary OptSel objects, while the project find/replace below receives
                        // the codes with their original casing.
                        GarbeRenXml.FindReplaceOptSelRules(lspecFile, (new OptSel(optGroup.Code.ToLower())), (new OptSel(newOptGroup.Code.ToLower())));

                        // Yes queues a FindReplace request with the old and new code instead of a
                        // refresh; No only refreshes.
                        if (MessageBox.Show("Execute Find/Replace option rule in project?", "Option Group Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                        {
                            WaitingForRevit = true;
                            m_Handler.dpEditOptions = this;
                            m_Handler.FindRule = optGroup.Code;
                            m_Handler.ReplaceRule = newOptGroup.Code;
                            m_Handler.request = EditOptionsPanelRequest.FindReplace;
                            m_ExEvent.Raise();
                        }
                        else
                        {
                            RefreshAll();
                        }
                    }
                    else { RefreshAll(); }
                }
            }

            else if (obj is OptSel)
            {
                OptSel optSel = (OptSel)obj;

                if (!optSel.IsLinked)
                {
                    OptSel newOptSel = EditOptionTools.EditOptSel(optSel, lspecFile, true);

                    // FindReplaceOptSet and FindReplaceOptSelRules run whenever lspecFile is
                    // non-empty, whether or not the code changed. Only the package rewrite and the
                    // project prompt depend on a code change. With an empty path, nothing after
                    // the dialog runs, not even a refresh.
                    if (!string.IsNullOrEmpty(lspecFile))
                    {
                        GarbeRenXml.FindReplaceOptSet(lspecFile, optSel, newOptSel);
                        GarbeRenXml.FindReplaceOptSelRules(lspecFile, optSel, newOptSel);

                        // Uses the same lower-cased comparison as the group branch: 'a1' to 'A1'
                        // skips the package rewrite and the prompt and just refreshes.
                        if (0 != string.Compare(optSel.Code.ToLower(), newOptSel.Code.ToLower(), false))
                        {
                            GarbeRenXml.FindReplaceOptPackage(lspecFile, optSel, newOptSel);

                            if (MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                            {
                                WaitingForRevit = true;
                                m_Handler.dpEditOptions = this;
                                m_Handler.FindRule = optSel.Code;
                                m_Handler.ReplaceRule = newOptSel.Code;
                                m_Handler.request = EditOptionsPanelRequest.FindReplace;
                                m_ExEvent.Raise();
                            }
                            else
                            {
                                RefreshAll();
                            }
                        }
                        else { RefreshAll(); }
                    }
                }
            }
        }


        /// <summary>
        /// Queues a FindReplace request with both rule strings empty, so no find/replace pair is
        /// preset from this panel. EditOpt uses the same request type with real codes.
        /// </summary>
        private void FindAndReplace()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            WaitingForRevit = true;
            m_Handler.dpEditOptions = this;
            m_Handler.FindRule = "";
            m_Handler.ReplaceRule = "";
            m_Handler.request = EditOptionsPanelRequest.FindReplace;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Deletion itself goes through EditOptionTools. Dependent sets and packages are handled,
        /// and the trees refreshed, only when that call returns true.
        /// </summary>
        private void DelOpt(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptGroup)
            {
                OptGroup optGroup = (OptGroup)obj;

                if (EditOptionTools.DelOptGroup(optGroup, lspecFile))
                {
                    // Linked selections are left out of the clean-up. If the group holds only
                    // linked selections, no prompt appears and only the refresh follows.
                    List<OptSel> lstNonLinkedOptSel = EnumerableExtensions.ToList(optGroup.OptSels.Where(os => !os.IsLinked));

                    //if optsels are not linked, ask if user wants to delete optsets containing them
                    if ((lstNonLinkedOptSel is not null) && (lstNonLinkedOptSel.Count > 0))
                    {
                        // Yes deletes every set and package that contains any unlinked selection
                        // of the group. No writes each containing package and set back through
                        // EditOptPackage and EditOptSet, passing the same object as old and new
                        // value, instead of deleting it.
                        if (MessageBox.Show("Delete Option Sets/Packages that contain Option Selections from the '" + optGroup.Name + "' Option Group?" + Constants.vbCrLf + Constants.vbCrLf + "Warning:" + Constants.vbCrLf + Constants.vbCrLf + "By selecting 'Yes', GarbeRen will remove any option set/option package that contain Option Selections from the '" + optGroup.Name + "' Option Group." + Constants.vbCrLf + Constants.vbCrLf + "By selecting 'No', GarbeRen will remove options contained within the '" + optGroup.Name + "' Option Group from option sets/packages but will preserve the option set/package.", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                        {
                            foreach (var optSel in lstNonLinkedOptSel)
                            {
                                foreach (OptSet ost in GarbeRenXml.GetOptSetsContaining(lspecFile, optSel))
                                    GarbeRenXml.DelOptSet(lspecFile, ost);
                                // The null check guards the foreach, which would throw on a null
                                // result. The lookup is then called again to get the sequence it
                                // iterates.
                                if ((GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel) != null))
                                {
                                    foreach (OptPackage optPackage in GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel))
                                        GarbeRenXml.DelOptPackage(lspecFile, optPackage);
                                }
                            }
                        }
                        else
                        {
                            foreach (var optSel in lstNonLinkedOptSel)
                            {
                                if ((GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel) != null))
                                {
                                    foreach (OptPackage optPackage in GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel))
                                        GarbeRenXml.EditOptPackage(lspecFile, optPackage, optPackage);
                                }
                                foreach (OptSet ost in GarbeRenXml.GetOptSetsContaining(lspecFile, optSel))
                                    GarbeRenXml.EditOptSet(lspecFile, ost, ost);
                            }
                        }
                    }
                    // Runs after either answer, and also when the group had no unlinked
                    // selections.
                    RefreshAll();
                }
            }
            else if (obj is OptSel)
            {
                OptSel optSel = (OptSel)obj;

                // The command layer already excludes linked and default selections, so no IsLinked
                // filter is applied here.
                if (EditOptionTools.DelOptSel(optSel, lspecFile))
                {
                    // Uses the same Yes/No split as the group branch, but for this single
                    // selection: Yes deletes containing sets, then packages; No writes containing
                    // packages, then sets, back unchanged as objects.
                    if (MessageBox.Show("Delete Option Sets/Packages that contain the '" + optSel.Name + "' Option Selection?" + Constants.vbCrLf + Constants.vbCrLf + "Warning:" + Constants.vbCrLf + Constants.vbCrLf + "By selecting 'Yes', GarbeRen will remove any option set/option package associated with the '" + optSel.Name + "' option selection." + Constants.vbCrLf + Constants.vbCrLf + "By selecting 'No', GarbeRen will remove the '" + optSel.Name + "' option selection from within any associated option sets/packages but will preserve the option set/package.", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                    {
                        // Step 1: Remove the OptSet from the project
                        foreach (OptSet ost in GarbeRenXml.GetOptSetsContaining(lspecFile, optSel))
                            GarbeRenXml.DelOptSet(lspecFile, ost);

                        // Step 2: Remove the OptPackage from the project
                        if ((GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel) != null))
                        {
                            foreach (OptPackage optPackage in GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel))
                                GarbeRenXml.DelOptPackage(lspecFile, optPackage);
                        }
                    }
                    else
                    {
                        if ((GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel) != null))
                        {
                            foreach (OptPackage optPackage in GarbeRenXml.GetOptPackagesContaining(lspecFile, optSel))
                                GarbeRenXml.EditOptPackage(lspecFile, optPackage, optPackage);
                        }
                        foreach (OptSet ost in GarbeRenXml.GetOptSetsContaining(lspecFile, optSel))
                            GarbeRenXml.EditOptSet(lspecFile, ost, ost);
                    }
                    // Runs after either answer once DelOptSel has returned true.
                    RefreshAll();
                }
            }
        }

        /// <summary>
        /// The values returned by the edit tools are not used here. RefreshAll runs afterwards for
        /// any obj, including null or an unrelated type.
        /// </summary>
        private void EditPackage(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptPackageGroup)
            {
                OptPackageGroup optPackageGroup = (OptPackageGroup)obj;
                OptPackageGroup newOptPackageGroup = EditOptionTools.EditOptPackageGroup(optPackageGroup, lspecFile);
            }
            else if (obj is OptPackage)
            {
                OptPackage optPackage = (OptPackage)obj;
                OptPackage newOptPackage = EditOptionTools.EditOptPackage(optPackage, lspecFile);
            }

            RefreshAll();
        }

        /// <summary>
        /// Unlike EditPackage, a refresh is queued only when obj is a package group or package, and
        /// the results of the delete tools are not checked.
        /// </summary>
        private void DelPackage(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptPackageGroup)
            {
                OptPackageGroup optPackageGroup = (OptPackageGroup)obj;
                EditOptionTools.DelOptPackageGroup(optPackageGroup, lspecFile);
                RefreshAll();
            }
            else if (obj is OptPackage)
            {
                OptPackage optPackage = (OptPackage)obj;
                EditOptionTools.DelOptPackage(optPackage, lspecFile);
                RefreshAll();
            }
        }

        /// <summary>
        /// Re-reads the option sets synchronously from the catalogue and rebuilds the grouped tree
        /// with the current grouping levels, with no round trip through Revit. OptSetGroups and
        /// OptSetsGrouped must be non-null, which the constructor sets up.
        /// </summary>
        private void ReloadOptSets()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSets = GarbeRenXml.GetOptSets(lspecFile);
            OptSetsGrouped.BuildOptSetTree((OptSets).ToList(), OptSetGroups.ToList(), false);
        }

        /// <summary>
        /// Only OptSet items open the editor; other nodes in this tree are ignored. Any exception
        /// here is logged as a warning rather than shown.
        /// </summary>
        private void tvOptSets_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                var css = (TreeView)sender;
                object item = css.SelectedItem;

                if (item is OptSet)
                    EditOptSet((OptSet)item);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

        }

        /// <summary>
        /// Opens the option-set editor on two blank sets, with all option groups offered. The
        /// edited tmpOptSet is added to the catalogue only when the dialog returns true. Nothing is
        /// sent to Revit; the set tree is reloaded from the file.
        /// </summary>
        private void AddOptSet()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                
                GarbeRen.Common.Views.EditOptSet frmAddOptSet = new EditOptSet();
                frmAddOptSet.lspecFile = lspecFile;
                frmAddOptSet.OriginalOptSet = new OptSet();
                frmAddOptSet.tmpOptSet = new OptSet();

                frmAddOptSet.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
                frmAddOptSet.IsRevitProject = true;

                if (frmAddOptSet.ShowDialog() == true)
                {
                    GarbeRenXml.AddOptSet(lspecFile, frmAddOptSet.tmpOptSet);
                    ReloadOptSets();
                }

                // Clearing DataContext detaches the closed dialog's bindings from its data.
                frmAddOptSet.DataContext = null;
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        /// <summary>
        /// The new set starts with the source's code, name, description and ForMaterials. The
        /// source's option selections are not copied into it but passed to GetOptGroups. On OK the
        /// result is added as a new set, so the source is never overwritten.
        /// </summary>
        private void CopyOptSet(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                GarbeRen.Common.Views.EditOptSet frmAddOptSet = new EditOptSet();
                frmAddOptSet.lspecFile = lspecFile;
                frmAddOptSet.IsRevitProject = true;
                frmAddOptSet.OriginalOptSet = new OptSet();
                frmAddOptSet.tmpOptSet = new OptSet();
                OptSet newOst = new OptSet(ost.Code, ost.Name) { Description = ost.Description, ForMaterials = ost.ForMaterials };
                frmAddOptSet.tmpOptSet = newOst;
                frmAddOptSet.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, ost.OptSels.ToList(), null, true);

                if (frmAddOptSet.ShowDialog() == true)
                {
                    GarbeRenXml.AddOptSet(lspecFile, frmAddOptSet.tmpOptSet);
                    ReloadOptSets();
                }
                frmAddOptSet.DataContext = null;
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        /// <summary>
        /// OriginalOptSet is the live set from the tree, and tmpOptSet is a fresh OptSet with the
        /// same code, name, description and ForMaterials. After OK, RenameOptionSet receives the
        /// original and the local newOst reference that was handed to the dialog.
        /// </summary>
        private void EditOptSet(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                GarbeRen.Common.Views.EditOptSet frmEditOptSet = new EditOptSet();
                frmEditOptSet.lspecFile = lspecFile;
                frmEditOptSet.OriginalOptSet = ost;
                frmEditOptSet.IsRevitProject = true;
                var newOst = new OptSet(ost.Code, ost.Name) { ForMaterials = ost.ForMaterials, Description = ost.Description };
                frmEditOptSet.tmpOptSet = newOst;
                frmEditOptSet.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, ost.OptSels.ToList(), null, true);

                if (frmEditOptSet.ShowDialog() == true)
                {
                    RenameOptionSet(ost, newOst);
                }

                frmEditOptSet.DataContext = null;
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        /// <summary>
        /// Asks first; on Yes it deletes from the catalogue and reloads, and any failure is shown
        /// as an error dialog.
        /// </summary>
        private void DelOptSet(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (MessageBox.Show("Delete Option Set?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
            {
                try
                {
                    GarbeRenXml.DelOptSet(lspecFile, ost);
                    ReloadOptSets();
                }
                catch (Exception ex)
                {
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting option set");
                    Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
                }
            }
        }

        /// <summary>
        /// The tree is reloaded whatever the wizard returns, and exceptions are not caught in this
        /// method.
        /// </summary>
        private void OptSetWizard()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            GarbeRen.Common.Views.AddOptSetWizard frmOptSetWizard = new GarbeRen.Common.Views.AddOptSetWizard(true);
            frmOptSetWizard.lspecFile = lspecFile;
            frmOptSetWizard.tmpOptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
            frmOptSetWizard.IsRevit = true;
            frmOptSetWizard.ShowDialog();

            ReloadOptSets();
            frmOptSetWizard.DataContext = null;
        }

        /// <summary>
        /// A null editOptSets is passed straight to the dialog, as AddMultipleOptSetCommand does;
        /// otherwise it carries the selected sets or all sets. The handler's InitAutoGenerateCode
        /// seeds the dialog, and on OK the chosen mode is written back and saved through a
        /// SaveAutoGenerateCode request.
        /// </summary>
        private void OpenBulkOptionSetDialog(ObservableCollection<OptSet> editOptSets = null)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            BulkOptionSet bulkDialog = new BulkOptionSet(lspecFile, editOptSets, m_Handler.InitAutoGenerateCode);
            bulkDialog.ShowDialog();

            // The cast below assumes the dialog's DataContext is a BulkOptionSetViewModel. A null
            // DataContext or a cancelled dialog skips the save.
            if (bulkDialog.DataContext is not null && bulkDialog.DialogResult == true)
            {
                var vm = (BulkOptionSetViewModel)bulkDialog.DataContext;

                // Flags are checked in the order Abbreviation, OptionNumber, Manual, and the first
                // true one wins. If none is true, the previous mode is kept, but the save request
                // is still queued.
                if(vm.IsAbbreviation)
                    m_Handler.InitAutoGenerateCode = global::GarbeRen.Common.Utilities.EnumAutoGenerateCode.Abbreviation;
                else if (vm.IsOptionNumber)
                    m_Handler.InitAutoGenerateCode = global::GarbeRen.Common.Utilities.EnumAutoGenerateCode.OptionNumber;
                else if (vm.IsManual)
                    m_Handler.InitAutoGenerateCode = global::GarbeRen.Common.Utilities.EnumAutoGenerateCode.Manual;

                WaitingForRevit = true;
                m_Handler.dpEditOptions = this;
                m_Handler.request = EditOptionsPanelRequest.SaveAutoGenerateCode;
                m_ExEvent.Raise();
            }

            bulkDialog.DataContext = null;
        }

        // Removes option selections not used by any of the given option sets from the list
        private void LimitOptSelList(ref ObservableCollection<OptSel> OptSels, List<OptSet> ostList)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            // Codes to drop are collected first and removed in a second pass, because removing
            // from OptSels while enumerating it would throw.
            List<OptSel> tmpOsList = new List<OptSel>();

            foreach (OptSel os in OptSels)
            {
                bool found = false;

                foreach (OptSet ost in ostList)
                {
                    foreach (OptSel tmpOptSel in ost.OptSels)
                    {
                        // Codes match by case-sensitive comparison: 'A1' in a set keeps 'A1' but
                        // not 'a1'. The break leaves only the inner loop, so the remaining sets
                        // are still scanned after a match.
                        if ((string.Compare(tmpOptSel.Code, os.Code, false) == 0))
                        {
                            found = true;
                            break;
                        }
                    }
                }

                if (!found)
                    tmpOsList.Add(os);
            }

            foreach (OptSel os in tmpOsList)
                OptSels.Remove(os);
        }

        /// <summary>
        /// Runs the batch dialog in copy mode. On OK only the set tree is reloaded from the
        /// catalogue, no Revit request is made, and the completion message is shown with false.
        /// </summary>
        private void BatchCopyAddRemoveOption(List<OptSet> ostList)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            BatchAddEditOptSet frmBatchOptSet = new BatchAddEditOptSet(lspecFile, ostList, BatchOptionType.BatchCopyAddRemoveOption, true, false);

            if (frmBatchOptSet.ShowDialog() == true)
            {
                ReloadOptSets();

                // Show completion messsage
                frmBatchOptSet.ShowCompletionMessage(false);
            }
        }

        /// <summary>
        /// Runs the batch dialog in edit mode, then compares each original set with its edited
        /// version to decide which ones need a rename in the project.
        /// </summary>
        private void BatchEditAddRemoveOption(List<OptSet> ostList)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            BatchAddEditOptSet frmBatchOptSet = new BatchAddEditOptSet(lspecFile, ostList, BatchOptionType.BatchEditAddRemoveOption, true, false);

            if (frmBatchOptSet.ShowDialog() == true)
            {
                // Handler fields and the waiting flag are set before the loop, even when nothing
                // ends up being raised. The dialog object itself is passed to the handler along
                // with the request.
                WaitingForRevit = true;
                m_Handler.dpEditOptions = this;
                m_Handler.request = EditOptionsPanelRequest.RenameOptionSets;
                m_Handler.dgBatchAddEditOptSet = frmBatchOptSet;

                foreach (OptSet ost in ostList)
                {
                    // Processed rows are matched to the original set by exact, case-sensitive
                    // Code.
                    var dgOstUpdated = frmBatchOptSet.ProceededSelOptSets.Where(x => string.Compare(x.Code, ost.Code, false) == 0).ToList();
                    // if dgUpdated does not have a record of this ost, skip
                    if (!dgOstUpdated.Any()) continue;
                    // build new opt set from data grid values
                    OptSet newOptSet = frmBatchOptSet.GetNewOptSet(ost);
                    if (newOptSet != null)
                    {
                        // IsRenameOptionSet writes newOptSet to the catalogue and reloads the tree
                        // on every call, so each edited set is saved whether or not it counts as a
                        // rename. Only a change in code, name or description queues a pair.
                        if (IsRenameOptionSet(ost, newOptSet))
                        {
                            // Old and new sets are appended at the same position, so OldOptSets[i]
                            // pairs with NewOptSets[i]. These lists are not cleared in this
                            // method.
                            m_Handler.OldOptSets.Add(ost);
                            m_Handler.NewOptSets.Add(newOptSet);
                        }
                    }
                }
                // One Raise covers all pairs. If no set was renamed, the panel stops waiting and
                // shows the completion message itself, with true.
                if (m_Handler.OldOptSets.Any())
                    m_ExEvent.Raise();
                else
                {
                    WaitingForRevit = false;
                    frmBatchOptSet.ShowCompletionMessage(true);
                }
            }
        }


        /// <summary>
        /// Saves newOptSet over oldOptSet in the catalogue and reloads before comparing, then
        /// returns true when code, name or description differ under case-sensitive comparison.
        /// ForMaterials and option selections don't affect the result. A null description against
        /// an empty one counts as different, since string.Compare orders null before every string.
        /// Exceptions are logged as warnings and yield false.
        /// </summary>
        private bool IsRenameOptionSet(OptSet oldOptSet, OptSet newOptSet)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                GarbeRenXml.EditOptSet(lspecFile, oldOptSet, newOptSet);
                ReloadOptSets();

                if(string.Compare(oldOptSet.Code, newOptSet.Code, false) != 0 ||
                    string.Compare(oldOptSet.Name, newOptSet.Name, false) != 0 || 
                    string.Compare(oldOptSet.Description, newOptSet.Description, false) != 0)
                {
                    return true;
                }
                
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return false;
        }

        /// <summary>
        /// Saves and compares the same way as IsRenameOptionSet, but queues a single
        /// RenameOptionSet request with both sets instead of returning a result. When code, name
        /// and description are unchanged, only the file reload happens. Failures show an error
        /// dialog.
        /// </summary>
        private void RenameOptionSet(OptSet oldOptSet, OptSet newOptSet)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                GarbeRenXml.EditOptSet(lspecFile, oldOptSet, newOptSet);
                ReloadOptSets();

                if (string.Compare(oldOptSet.Code, newOptSet.Code, false) != 0 ||
                    string.Compare(oldOptSet.Name, newOptSet.Name, false) != 0 ||
                    string.Compare(oldOptSet.Description, newOptSet.Description, false) != 0)
                {
                    WaitingForRevit = true;
                    m_Handler.dpEditOptions = this;
                    m_Handler.request = EditOptionsPanelRequest.RenameOptionSet;
                    m_Handler.OldOptSet = oldOptSet;
                    m_Handler.NewOptSet = newOptSet;
                    m_ExEvent.Raise();
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        #region COMMANDS

        /// <summary>
        /// Each read of a command property builds a new RelayCommand around the matching _Execute
        /// and _CanExecute methods; the same pattern repeats for every command below.
        /// </summary>
        public ICommand AddOptGroupCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptGroupCommand_Execute(a), a => AddOptGroupCommand_CanExecute(a));
            }
        }

        private bool AddOptGroupCommand_CanExecute(object obj)
        {
            return true;
        }

        void AddOptGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            // A full refresh follows whether or not the tool actually added a group.
            EditOptionTools.AddOptGroup(lspecFile, true);
            RefreshAll();
        }

        public ICommand AddOptSelCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptSelCommand_Execute(a), a => AddOptSelCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Adding a selection needs at least one existing group to put it in.
        /// </summary>
        private bool AddOptSelCommand_CanExecute(object obj)
        {
            if (OptGroups.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// The target group comes from the clicked group, or from the clicked selection's own
        /// OptGroup. Any other parameter, including null, passes a null group to AddOptSel.
        /// </summary>
        void AddOptSelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptGroup optGroup = null;
            if (obj is OptGroup)
            {
                optGroup = (OptGroup)obj;
            }
            else if (obj is OptSel)
            {
                optGroup = ((OptSel)obj).OptGroup;
            }

            EditOptionTools.AddOptSel(optGroup, lspecFile, true);
            RefreshAll();
        }

        public ICommand EditOptCommand
        {
            get
            {
                return new RelayCommand((a) => EditOptCommand_Execute(a), a => EditOptCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Only unlinked groups and selections can be edited. The double-click path skips this
        /// check, but EditOpt repeats it.
        /// </summary>
        private bool EditOptCommand_CanExecute(object obj)
        {
            if(obj is OptGroup)
            {
                if (((OptGroup)obj).IsLinked)
                    return false;
                else
                    return true;
            }
            else if(obj is OptSel)
            {
                if (((OptSel)obj).IsLinked)
                    return false;
                else
                    return true;
            }
            else
            {
                return false;
            }
        }

        void EditOptCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditOpt(obj);
        }

        public ICommand CopyOptCommand
        {
            get
            {
                return new RelayCommand((a) => CopyOptCommand_Execute(a), a => CopyOptCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Linked items may be copied, unlike with edit and delete.
        /// </summary>
        private bool CopyOptCommand_CanExecute(object obj)
        {
            if (obj is OptGroup || obj is OptSel)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void CopyOptCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptGroup)
            {
                EditOptionTools.CopyOptGroup((OptGroup)obj, lspecFile, true);
            }
            else if (obj is OptSel)
            {
                EditOptionTools.CopyOptSel((OptSel)obj, lspecFile, true);
            }

            RefreshAll();
        }

        public ICommand DeleteOptCommand
        {
            get
            {
                return new RelayCommand((a) => DeleteOptCommand_Execute(a), a => DeleteOptCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Selections are protected when linked or marked default; groups only when linked. A group
        /// holding a default selection can therefore still be deleted.
        /// </summary>
        private bool DeleteOptCommand_CanExecute(object obj)
        {
            if (obj is OptGroup)
            {
                if (((OptGroup)obj).IsLinked)
                    return false;
                else
                    return true;
            }
            else if(obj is OptSel)
            {
                if (((OptSel)obj).IsLinked || ((OptSel)obj).IsDefault)
                    return false;
                else
                    return true;
            }
            else
            {
                return false;
            }
        }

        void DeleteOptCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            DelOpt(obj);
        }

        public ICommand ImportOptCommand
        {
            get
            {
                return new RelayCommand((a) => ImportOptCommand_Execute(a), a => ImportOptCommand_CanExecute(a));
            }
        }

        private bool ImportOptCommand_CanExecute(object obj)
        {
            return true;


        }

        /// <summary>
        /// Passes the current groups, fetched with the last argument false rather than the true
        /// used by the option-set dialogs in this class, to the import tool, then refreshes.
        /// </summary>
        void ImportOptCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditOptionTools.ImportOpt(GarbeRenXml.GetOptGroups(lspecFile, null, null, false).ToList(), lspecFile);
            RefreshAll();
        }
        public ICommand EditLinksCommand
        {
            get
            {
                return new RelayCommand((a) => EditLinksCommand_Execute(a), a => EditLinksCommand_CanExecute(a));
            }
        }

        private bool EditLinksCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The links dialog loads its data through RefreshOptionLinks before it is shown. The panel
        /// refreshes after it closes, whatever the result.
        /// </summary>
        void EditLinksCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptionLinks frm = new OptionLinks();
            frm.lspecFile = lspecFile;
            frm.RefreshOptionLinks();
            frm.ShowDialog();
            RefreshAll();
        }

        public ICommand ReloadCommand
        {
            get
            {
                return new RelayCommand((a) => ReloadCommand_Execute(a), a => ReloadCommand_CanExecute(a));
            }
        }

        private bool ReloadCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Manual refresh; like every other RefreshAll call it goes through the Revit external
        /// event.
        /// </summary>
        void ReloadCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            RefreshAll();
        }

        public ICommand FindAndReplaceCommand
        {
            get
            {
                return new RelayCommand((a) => FindAndReplaceCommand_Execute(a), a => FindAndReplaceCommand_CanExecute(a));
            }
        }

        private bool FindAndReplaceCommand_CanExecute(object obj)
        {
            return true;

        }

        void FindAndReplaceCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            FindAndReplace();
        }

        public ICommand AddOptPackageGroupCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptPackageGroupCommand_Execute(a), a => AddOptPackageGroupCommand_CanExecute(a));
            }
        }

        private bool AddOptPackageGroupCommand_CanExecute(object obj)
        {
            return true;
        }

        void AddOptPackageGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditOptionTools.AddOptPackageGroup(lspecFile);
            RefreshAll();
        }

        public ICommand AddOptPackageCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptPackageCommand_Execute(a), a => AddOptPackageCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Adding a package needs at least one package group.
        /// </summary>
        private bool AddOptPackageCommand_CanExecute(object obj)
        {
            if (OptPackageGroups.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// The group comes from the clicked group or from the clicked package's OptPackageGroup;
        /// otherwise null is passed on to AddOptPackage.
        /// </summary>
        void AddOptPackageCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptPackageGroup optPackageGroup = null;

            if (obj is OptPackageGroup)
            {
                optPackageGroup = (OptPackageGroup)obj;
            }
            else if (obj is OptPackage)
            {
                optPackageGroup = ((OptPackage)obj).OptPackageGroup;
            }

            EditOptionTools.AddOptPackage(optPackageGroup, lspecFile);
            RefreshAll();
        }

        public ICommand EditPackageCommand
        {
            get
            {
                return new RelayCommand((a) => EditPackageCommand_Execute(a), a => EditPackageCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Package groups and packages are editable without any link check, unlike option groups
        /// and selections.
        /// </summary>
        private bool EditPackageCommand_CanExecute(object obj)
        {
            if (obj is OptPackageGroup)
            {
                return true;
            }
            else if (obj is OptPackage)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void EditPackageCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditPackage(obj);
        }

        public ICommand CopyPackageCommand
        {
            get
            {
                return new RelayCommand((a) => CopyPackageCommand_Execute(a), a => CopyPackageCommand_CanExecute(a));
            }
        }

        private bool CopyPackageCommand_CanExecute(object obj)
        {
            if (obj is OptPackageGroup || obj is OptPackage)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Copies within the catalogue through EditOptionTools, then queues a refresh.
        /// </summary>
        void CopyPackageCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (obj is OptPackageGroup)
            {
                EditOptionTools.CopyOptPackageGroup((OptPackageGroup)obj, lspecFile);
            }
            else if (obj is OptPackage)
            {
                EditOptionTools.CopyOptPackage((OptPackage)obj, lspecFile);
            }

            RefreshAll();
        }

        public ICommand DeletePackageCommand
        {
            get
            {
                return new RelayCommand((a) => DeletePackageCommand_Execute(a), a => DeletePackageCommand_CanExecute(a));
            }
        }

        private bool DeletePackageCommand_CanExecute(object obj)
        {
            if (obj is OptPackageGroup)
            {
                return true;
            }
            else if (obj is OptPackage)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void DeletePackageCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            DelPackage(obj);
        }

        #region OPTION_SELS

        public ICommand BatchCopyAddOptionCommand
        {
            get
            {
                return new RelayCommand((a) => BatchCopyAddOptionCommand_Execute(a), a => BatchCopyAddOptionCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// Reads IsSelected from the flat OptSets list, not from OptSetsGrouped.GetSelectedOptSets
        /// as the delete and copy commands do.
        /// </summary>
        private bool BatchCopyAddOptionCommand_CanExecute(object obj)
        {
            IEnumerable<OptSet> selectedOptSets = OptSets.Where(ost => ost.IsSelected);

            if (selectedOptSets.Count() > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void BatchCopyAddOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                // Gets selected optsets for macros from existing set list
                // ToList converts iterable object to simple generic list
                List<OptSet> macros = OptSets.Where(ost => ost.IsSelected).ToList();

                BatchCopyAddRemoveOption(macros);

            }
            catch (Exception ex)
            {
                // Exceptions from the batch flow are logged as warnings only, with no dialog.
                Logger.LogWarning(ex);
            }
        }

        public ICommand BatchEditAddOptionCommand
        {
            get
            {
                return new RelayCommand((a) => BatchEditAddOptionCommand_Execute(a), a => BatchEditAddOptionCommand_CanExecute(a));
            }
        }

        private bool BatchEditAddOptionCommand_CanExecute(object obj)
        {
            IEnumerable<OptSet> selectedOptSets = OptSets.Where(ost => ost.IsSelected);

            if (selectedOptSets.Count() > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void BatchEditAddOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                // Gets selected optsets for macros from existing set list
                // ToList converts iterable object to generic list
                List<OptSet> macros = OptSets.Where(ost => (ost.IsSelected)).ToList();

                // Saves the edited sets and may queue a RenameOptionSets request. Exceptions are
                // logged as warnings only.
                BatchEditAddRemoveOption(macros);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        #endregion OPTION_SELS

        #region OPTION_SETS

        public ICommand AddOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptSetCommand_Execute(a), a => AddOptSetCommand_CanExecute(a));
            }
        }

        private bool AddOptSetCommand_CanExecute(object obj)
        {
            return true;
        }

        void AddOptSetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            AddOptSet();
        }

        public ICommand EditOptSetCommand
        {
            get
            {
                // The parameter is cast to OptSet before the call. CanExecute returns false for
                // anything else, so command sources that check it never pass a non-OptSet here.
                return new RelayCommand((a) => EditOptSetCommand_Execute((OptSet)a), a => EditOptSetCommand_CanExecute(a));
            }
        }

        private bool EditOptSetCommand_CanExecute(object obj)
        {
            if (obj is OptSet)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void EditOptSetCommand_Execute(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditOptSet(ost);
        }

        public ICommand CopyOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => CopyOptSetCommand_Execute((OptSet)a), a => CopyOptSetCommand_CanExecute(a));
            }
        }

        private bool CopyOptSetCommand_CanExecute(object obj)
        {
            if (obj is OptSet)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void CopyOptSetCommand_Execute(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            CopyOptSet(ost);
        }

        public ICommand DeleteOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => DeleteOptSetCommand_Execute((OptSet)a), a => DeleteOptSetCommand_CanExecute(a));
            }
        }

        private bool DeleteOptSetCommand_CanExecute(object obj)
        {
            if (obj is OptSet)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        void DeleteOptSetCommand_Execute(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            DelOptSet(ost);
        }

        public ICommand DeleteOptSetsCommand
        {
            get
            {
                return new RelayCommand((a) => DeleteOptSetsCommand_Execute(a), a => DeleteOptSetsCommand_CanExecute(a));
            }
        }

        private bool DeleteOptSetsCommand_CanExecute(object obj)
        {
            if (OptSetsGrouped.GetSelectedOptSets().Count < 1) return false;
            return true;
        }

        /// <summary>
        /// Bulk delete uses the grouped tree's selection and a single DelOptSets call for all of
        /// them. No Revit request is made.
        /// </summary>
        void DeleteOptSetsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (MessageBox.Show("Delete Option Set(s)?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
            {
                List<OptSet> selectedOsts = OptSetsGrouped.GetSelectedOptSets();
                GarbeRenXml.DelOptSets(lspecFile, selectedOsts);
                ReloadOptSets();
            }
        }

        public ICommand CopyOptSetsCommand
        {
            get
            {
                return new RelayCommand((a) => CopyOptSetsCommand_Execute(a), a => CopyOptSetsCommand_CanExecute(a));
            }
        }

        private bool CopyOptSetsCommand_CanExecute(object obj)
        {
            if (OptSetsGrouped.GetSelectedOptSets().Count < 1) return false;
            return true;
        }

        /// <summary>
        /// The copy dialog receives all selected sets, and a reload follows only when it returns
        /// true.
        /// </summary>
        void CopyOptSetsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                List<OptSet> selectedOsts = OptSetsGrouped.GetSelectedOptSets();
                CopyOptSet frm = new CopyOptSet(lspecFile, selectedOsts);
                if (frm.ShowDialog() == true) { ReloadOptSets(); }
                frm.DataContext = null;
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        public ICommand AddOptSetGroupCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptSetGroupCommand_Execute(a), a => AddOptSetGroupCommand_CanExecute(a));
            }
        }

        /// <summary>
        /// A new level is allowed only while there are fewer levels than option groups: with 3
        /// option groups, levels can grow to 3.
        /// </summary>
        private bool AddOptSetGroupCommand_CanExecute(object obj)
        {
            if (OptGroups.Count < 1) return false;
            if (OptSetGroups.Count >= OptGroups.Count) return false;
            return true;
        }

        /// <summary>
        /// The new level takes the name of the option group at index OptSetGroups.Count, the next
        /// unused position: with 1 level and groups [A, B, C], it gets B's name. An out-of-range
        /// index is logged, and the level is still added without a name. No reload happens here,
        /// unlike when a level is removed.
        /// </summary>
        void AddOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptGroup og = new OptGroup(false);

            try
            {
                og.Name = OptGroups[OptSetGroups.Count].Name;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            OptSetGroups.Add(og);
        }

        public ICommand RemoveOptSetGroupCommand
        {
            get
            {
                return new RelayCommand((a) => RemoveOptSetGroupCommand_Execute(a), a => RemoveOptSetGroupCommand_CanExecute(a));
            }
        }

        private bool RemoveOptSetGroupCommand_CanExecute(object obj)
        {
            if (OptSetGroups.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Removes the deepest level and rebuilds the tree at once.
        /// </summary>
        void RemoveOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (OptSetGroups.Count > 0)
            {
                OptSetGroups.RemoveAt((OptSetGroups.Count - 1));
                ReloadOptSets();
            }
        }

        public ICommand OptSetGroupClickCommand
        {
            get
            {
                return new RelayCommand((a) => OptSetGroupClickCommand_Execute((OptSetGroup)a), a => OptSetGroupClickCommand_CanExecute(a));
            }
        }

        private bool OptSetGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Passes the group node's check state to all sets under it; any value other than true
        /// clears them.
        /// </summary>
        void OptSetGroupClickCommand_Execute(OptSetGroup osg)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            if (osg.IsSelected == true)
                osg.SelAllSets(true);
            else
                osg.SelAllSets(false);
        }

        public ICommand CheckAllCommand
        {
            get
            {
                return new RelayCommand((a) => CheckAllCommand_Execute(), a => CheckAllCommand_CanExecute());
            }
        }

        private bool CheckAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Selects every set in the grouped tree without reloading anything; UncheckAllCommand
        /// clears them the same way.
        /// </summary>
        void CheckAllCommand_Execute()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSetsGrouped.SelAllSets(true);
        }

        public ICommand UncheckAllCommand
        {
            get
            {
                return new RelayCommand((a) => UncheckAllCommand_Execute(), a => UncheckAllCommand_CanExecute());
            }
        }

        private bool UncheckAllCommand_CanExecute()
        {
            return true;
        }

        void UncheckAllCommand_Execute()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSetsGrouped.SelAllSets(false);
        }

        public ICommand ExpandAllCommand
        {
            get
            {
                return new RelayCommand((a) => ExpandAllCommand_Execute(), a => ExpandAllCommand_CanExecute());
            }
        }

        private bool ExpandAllCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// Expands every node of the grouped tree; CollapseAllCommand passes false to collapse
        /// them.
        /// </summary>
        void ExpandAllCommand_Execute()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSetsGrouped.ExpandAllSets(true);
        }

        public ICommand CollapseAllCommand
        {
            get
            {
                return new RelayCommand((a) => CollapseAllCommand_Execute(), a => CollapseAllCommand_CanExecute());
            }
        }

        private bool CollapseAllCommand_CanExecute()
        {
            return true;
        }

        void CollapseAllCommand_Execute()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSetsGrouped.ExpandAllSets(false);
        }

        public ICommand AddOptSetWizardCommand
        {
            get
            {
                return new RelayCommand((a) => AddOptSetWizardCommand_Execute(a), a => AddOptSetWizardCommand_CanExecute(a));
            }
        }

        private bool AddOptSetWizardCommand_CanExecute(object obj)
        {
            return true;
        }

        void AddOptSetWizardCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OptSetWizard();
        }

        public ICommand ValidateOptionSetCommand
        {
            get
            {
                return new RelayCommand((a) => ValidateOptionSet_Execute((OptSet)a), a => ValidateOptionSet_CanExecute(a));
            }
        }

        private bool ValidateOptionSet_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The validation browser receives only the catalogue path. A DirectoryNotFoundException is
        /// shown with its own message, other failures use the shared error dialog, and the tree
        /// reloads only when the browser returns true.
        /// </summary>
        void ValidateOptionSet_Execute(OptSet ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            try
            {
                List<OptSet> selectedOsts = OptSetsGrouped.GetSelectedOptSets();
                ValidationBrowser frm = new ValidationBrowser(lspecFile);
                if (frm.ShowDialog() == true) { ReloadOptSets(); }
                frm.DataContext = null;
            }
            catch (DirectoryNotFoundException ex)
            {

                MessageBox.Show(ex.Message, "Directory Not Found", MessageBoxButton.OK, MessageBoxImage.Error);
                Logger.LogWarning(ex);
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("validating option set");
                Logger.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, ex);
            }
        }

        public ICommand ImportOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => ImportOptSetCommand_Execute(a), a => ImportOptSetCommand_CanExecute(a));
            }
        }

        private bool ImportOptSetCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Imported sets appear through a full refresh rather than through ReloadOptSets.
        /// </summary>
        void ImportOptSetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            EditOptionTools.ImportOptSet(lspecFile);
            RefreshAll();
        }

        public ICommand AddMultipleOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => AddMultipleOptSetCommand_Execute(a), a => AddMultipleOptSetCommand_CanExecute(a));
            }
        }

        private bool AddMultipleOptSetCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Opens the bulk dialog with no existing sets. The reload after it runs whether or not the
        /// dialog was confirmed, and before any queued save of the code mode has run.
        /// </summary>
        void AddMultipleOptSetCommand_Execute(object ost)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            OpenBulkOptionSetDialog();
            ReloadOptSets();
        }

        public ICommand EditSelectedOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => EditSelectedOptSetCommand_Execute(a), a => EditSelectedOptSetCommand_CanExecute(a));
            }
        }

        private bool EditSelectedOptSetCommand_CanExecute(object obj)
        {

            if (OptSetsGrouped.GetSelectedOptSets().Count < 1) return false;
            return true;
        }

        /// <summary>
        /// Copies the grouped tree's current selection into a new collection for the bulk dialog.
        /// </summary>
        void EditSelectedOptSetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            ObservableCollection<OptSet> editOptsets = new ObservableCollection<OptSet>(OptSetsGrouped.GetSelectedOptSets());
            OpenBulkOptionSetDialog(editOptsets);
            ReloadOptSets();
        }

        public ICommand EditAllOptSetCommand
        {
            get
            {
                return new RelayCommand((a) => EditAllOptSetCommand_Execute(a), a => EditAllOptSetCommand_CanExecute(a));
            }
        }

        private bool EditAllOptSetCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Reads all sets from the catalogue file rather than from the OptSets list.
        /// </summary>
        void EditAllOptSetCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            ObservableCollection<OptSet> editOptsets = new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(lspecFile));
            OpenBulkOptionSetDialog(editOptsets);
            ReloadOptSets();
        }

        #endregion OPTION_SETS

        public ICommand SyncPipelineOptsCommand
        {
            get
            {
                return new RelayCommand(a => SyncPipelineOptsCommand_Execute(a), a => SyncPipelineOptsCommand_CanExecute(a));
            }
        }

        private bool SyncPipelineOptsCommand_CanExecute(object obj)
        {
            if (IsPipelineEnabled)
                return true;
            return false;
        }

        /// <summary>
        /// Queues SyncPipelineOpts without setting WaitingForRevit, unlike the other requests in
        /// this panel.
        /// </summary>
        void SyncPipelineOptsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            m_Handler.dpEditOptions = this;
            m_Handler.request = EditOptionsPanelRequest.SyncPipelineOpts;
            m_ExEvent.Raise();
        }

        #endregion

        #endregion


        #region EditOptionsPanel Init

        /// <summary>
        /// Markup is loaded first so the named tree views exist. The collections are then assigned
        /// through their dependency properties, where bindings pick them up, and DataContext is set
        /// to the panel so the markup binds to these properties and commands. DocPath is left
        /// unset, so no refresh is queued during construction.
        /// </summary>
        public EditOptionsPanel()
        {
            InitializeComponent();
            OptGroups = new ObservableCollection<OptGroup>();
            OptSetGroups = new ObservableCollection<OptGroup>();
            OptSetsGrouped = new OptSetGroup();
            OptSets = new ObservableCollection<OptSet>();
            OptPackageGroups = new ObservableCollection<OptPackageGroup>();
            QcViewModel = new QcOptionSetsViewModel(null);
            IsPipelineEnabled = false;
            DataContext = this;
        }

        #endregion

        /// <summary>
        /// Loads the panel's markup once per instance. The loader calls back into Connect and the
        /// style connector for named and templated elements.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }
            _contentLoaded = true;
            Uri resourceLocater = new Uri("/GarbeRen.Revit;V27.1.2.0;component/views/editoptionspanel.xaml", UriKind.Relative);
            Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Assigned by Connect. The setter is Synchronized, so assignments lock on this instance;
        /// tvOptionPackages and tvOptSets follow the same pattern.
        /// </summary>
        internal virtual TreeView tvOptions
        {
            get
            {
                return this._tvOptions;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._tvOptions = value;
            }
        }

        internal virtual TreeView tvOptionPackages
        {
            get
            {
                return this._tvOptionPackages;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._tvOptionPackages = value;
            }
        }

        internal virtual TreeView tvOptSets
        {
            get
            {
                return this._tvOptSets;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._tvOptSets = value;
            }
        }

        /// <summary>
        /// Lets the markup loader turn a handler name into a delegate bound to this instance.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        internal global::System.Delegate _CreateDelegate(global::System.Type delegateType, string handler)
        {
            return global::System.Delegate.CreateDelegate(delegateType, this, handler);
        }

        /// <summary>
        /// Called by the loader once per connection id: ids 1, 3 and 6 store the three tree views
        /// and hook their double-click handlers. Any other id marks the content as loaded.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        public void Connect(int connectionId, object target)
        {
            if((connectionId == 1))
            {
                this.tvOptions = ((System.Windows.Controls.TreeView)(target));
                this.tvOptions.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptions_MouseDoubleClick);
                return;
            }
            if((connectionId == 3))
            {
                this.tvOptionPackages = ((System.Windows.Controls.TreeView)(target));
                this.tvOptionPackages.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptionPackages_MouseDoubleClick);
                return;
            }
            if((connectionId == 6))
            {
                this.tvOptSets = ((System.Windows.Controls.TreeView)(target));
                this.tvOptSets.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptSets_MouseDoubleClick);
                return;
            }
            this._contentLoaded = true;
        }

        /// <summary>
        /// Called for elements created from styles or templates, possibly many times per id. Ids 2
        /// and 4 hook the same handler to both Checked and Unchecked, so either toggle
        /// re-evaluates. Id 5 reloads the option-set tree whenever that selector's selection
        /// changes.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        public void System_Windows_Markup_IStyleConnector_Connect(int connectionId, object target)
        {
            if ((connectionId == 2))
            {
                ((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.tvOptions_Checked);
                ((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.tvOptions_Checked);
            }
            if ((connectionId == 4))
            {
                ((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.tvOptionPackages_Checked);
                ((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.tvOptionPackages_Checked);
            }
            if ((connectionId == 5))
            {
                ((System.Windows.Controls.Primitives.Selector)(target)).SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(delegate (object sender, SelectionChangedEventArgs e) { ReloadOptSets(); });
            }
        }

        /// <summary>
        /// Explicit IStyleConnector implementation that forwards to the public method above.
        /// </summary>
        void IStyleConnector.Connect(int connectionId, object target)
        {
            this.System_Windows_Markup_IStyleConnector_Connect(connectionId, target);
        }
    }
}
