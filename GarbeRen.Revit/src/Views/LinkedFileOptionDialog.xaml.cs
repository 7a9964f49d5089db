/*
 * Lets the user add, edit, delete and save Revit and CAD link entries for a Revit document, with
 * every change that touches the model deferred to Revit's API context. The constructor loads both
 * link lists from the document through SettingTools, and the XAML binds to this window's
 * dependency properties and ICommand getters. Each action sets WaitingForRevit, gives the shared
 * EditLinkedFiledOptHandler this dialog and a request code, and then raises m_ExEvent so Revit
 * runs the handler later. ShowErrorReport writes a text report into the project folder and opens
 * it.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows.Controls;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    // Form for displays Linked Files and Selected Options
    public partial class LinkedFileOptionDialog : Window
    {
        #region Form Events

        // Revit view
        public View ActiveView;
        // GarbeRen file
        public string lspecFile;
        /// <summary>
        /// The document passed to the constructor; the refresh methods and ShowErrorReport read
        /// links and the project folder from it.
        /// </summary>
        Document doc;
        /// <summary>
        /// After each RefreshRevitLinkedFiles this refers to the same collection instance as
        /// RevitLinkedFiles, not a copy.
        /// </summary>
        ObservableCollection<LinkedFile> rvtLinksList;
        public LinkedFileOpt OriginalOpt;
        public bool IsDirty = false;
        public bool IsValid = false;
        public string revitLinkedFilePath;

        // handles request made by dialog when they need to run in the Revit API context
        public EditLinkedFiledOptHandler m_Handler;
        /// <summary>
        /// The constructor assigns neither m_Handler nor m_ExEvent, so the code that opens the
        /// dialog must set both before any command or double-click runs; otherwise the request
        /// methods dereference null.
        /// </summary>
        public ExternalEvent m_ExEvent;


        //close window
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            // Closing only shuts the window; it raises no external event, so nothing is written
            // back to the model.
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(Close_Click)}");
            this.Close();
        }


        // Build error report to list the errors resulting from a refresh
        void ShowErrorReport(string Header, int NumSelected, int NumUpdated, List<string> ReportMessages)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(ShowErrorReport)}");
            // The report goes in the project directory that GarbeRenDefaults derives from the
            // document, under a fixed file name, so each report replaces the previous one.
            DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(doc);
            string log = projDir.FullName + "\\Repath Link Errors.txt";
            try
            {
                // Any old report is removed first, so the file holds only the latest refresh's
                // results.
                if (File.Exists(log))
                    File.Delete(log);

                using (StreamWriter writer = File.CreateText(log))
                {
                    writer.WriteLine($"User = {Environment.UserName}");
                    // The format uses hyphens instead of slashes or colons in the date and time.
                    writer.WriteLine($"Date = {DateTime.Now.ToString("M-dd-yy HH-mm-ss")}");
                    writer.WriteLine(Header);
                    // For example, NumUpdated 3 and NumSelected 5 give "3 of 5 link paths
                    // updated."; the per-link messages follow after a blank line.
                    writer.WriteLine($"{NumUpdated} of {NumSelected} link paths updated.");
                    writer.WriteLine();

                    foreach (string m in ReportMessages)
                        writer.WriteLine(m);
                }

                // Opens the finished report through the platform helper, so the user sees it as
                // soon as it is written.
                BackwardCompatibleFactory.ProcessStart(log);
            }
            catch (Exception ex)
            {
                // Any failure in deleting, writing or opening the report lands here. It is
                // recorded in the Visual Basic runtime error state, shown to the user and logged,
                // then the error state is cleared, so the exception never leaves ShowErrorReport.
                ProjectData.SetProjectError(ex);
                Exception ErrReport = ex;
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("showing the error report");
                Logger.LogError(nameof(ShowErrorReport), ErrReport);
                ProjectData.ClearProjectError();
            }
        }


        // refresh Revit links list
        public void RefreshRevitLinkedFiles(string action = "")
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(RefreshRevitLinkedFiles)}");
            // Builds a new collection instead of changing the old one, so bindings on
            // RevitLinkedFiles receive a property change and redraw the grid with the current
            // links.
            RevitLinkedFiles = new ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(doc));
            // Keeps the private field pointing at the new collection; otherwise it would still
            // hold the previous one.
            rvtLinksList = RevitLinkedFiles;
        }

        //refresh CAD link list
        public void RefreshCADLinkedFiles(string action = "")
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(RefreshCADLinkedFiles)}");
            // Like the Revit refresh, this swaps in a new collection, and the binding picks it up
            // through the dependency property.
            CADLinkedFiles = new ObservableCollection<CADLinkedFile>(SettingTools.GetCADLinkedFiles(doc));
        }        

        /// <summary>
        /// Requires a Revit document. The empty collections are set before the refreshes so the
        /// bound properties are never null while the window builds, and setting DataContext to the
        /// window itself lets the XAML bind by property name.
        /// </summary>
        public LinkedFileOptionDialog(Document _doc)
        {
            InitializeComponent();
            doc = _doc;

            // Starts with a fresh option object built from null, so EditOpt is never null when
            // bindings first read it.
            EditOpt = new LinkedFileOpt(null);
            RevitLinkedFiles = new ObservableCollection<LinkedFile>();
            CADLinkedFiles = new ObservableCollection<CADLinkedFile>();
            RefreshRevitLinkedFiles();
            RefreshCADLinkedFiles();

            // Assign Data Context for Binding
            this.DataContext = this;
        }
        #endregion

        #region Dependency Properties
        /// <summary>
        /// The name passed to Register is the one WPF uses for binding and property-change
        /// metadata, while RevitLinks2 is the C# wrapper over the same stored value.
        /// </summary>
        public static readonly System.Windows.DependencyProperty RevitLinks2Property = System.Windows.DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));
        
        // Revit Links control
        public ObservableCollection<LinkedFile> RevitLinks2
        {
            get
            {
                return (ObservableCollection<LinkedFile>)GetValue(LinkedFileOptionDialog.RevitLinks2Property);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.RevitLinks2Property, value);
            }
        }

        public static readonly System.Windows.DependencyProperty SelRevitLinksProperty = System.Windows.DependencyProperty.Register("SelRevitLinks", typeof(LinkedFile), typeof(LinkedFileOptionDialog));

        // Selected Revit Link control
        public LinkedFile SelRevitLinks
        {
            get
            {
                return (LinkedFile)GetValue(LinkedFileOptionDialog.SelRevitLinksProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.SelRevitLinksProperty, value);
            }
        }
        
        /// <summary>
        /// This property has no explicit default metadata, so it starts as false. Every request
        /// method sets it to true before raising the external event, and nothing in this class sets
        /// it back to false.
        /// </summary>
        public static readonly System.Windows.DependencyProperty WaitingForRevitProperty = System.Windows.DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(LinkedFileOptionDialog));

        // Disables window while waiting for call to Revit to return
        public bool WaitingForRevit
        {
            get
            {
                return (bool)GetValue(LinkedFileOptionDialog.WaitingForRevitProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.WaitingForRevitProperty, value);
            }
        }

        /// <summary>
        /// Holds the option being edited; the constructor sets it to a LinkedFileOpt built from
        /// null.
        /// </summary>
        public static readonly System.Windows.DependencyProperty EditOptProperty = System.Windows.DependencyProperty.Register("EditOpt", typeof(LinkedFileOpt), typeof(LinkedFileOptionDialog));

                
        // Linked File Option Being Edited
        public LinkedFileOpt EditOpt
        {
            get
            {
                return (LinkedFileOpt)GetValue(LinkedFileOptionDialog.EditOptProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.EditOptProperty, value);
            }
        }
        
        /// <summary>
        /// Holds an int and starts at zero because no default metadata is given.
        /// </summary>
        public static readonly System.Windows.DependencyProperty SelElemCountProperty = System.Windows.DependencyProperty.Register("SelElemCount", typeof(int), typeof(LinkedFileOptionDialog));

        // Count of elements that meet the selected optional conditions
        public int SelElemCount
        {
            get
            {
                return (int)GetValue(LinkedFileOptionDialog.SelElemCountProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.SelElemCountProperty, value);
            }
        }

       
        
        public static readonly System.Windows.DependencyProperty SelCondProperty = System.Windows.DependencyProperty.Register("SelCond", typeof(LinkedFileOptCond), typeof(LinkedFileOptionDialog));

        // Selected Optional Condition control
        public LinkedFileOptCond SelCond
        {
            get
            {
                return (LinkedFileOptCond)GetValue(LinkedFileOptionDialog.SelCondProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.SelCondProperty, value);
            }
        }

        public static readonly System.Windows.DependencyProperty revitLinkedFilePathNameProperty = System.Windows.DependencyProperty.Register("revitLinkedFilePathName", typeof(string), typeof(LinkedFileOptionDialog));

        // Revit linked file path name
        public string revitLinkedFilePathName
        {
            get
            {
                return (string)GetValue(LinkedFileOptionDialog.revitLinkedFilePathNameProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.revitLinkedFilePathNameProperty, value);
            }
        }

        /// <summary>
        /// Registered under the name "RevitLinksList", the same name as the CLR wrapper below.
        /// </summary>
        public static readonly System.Windows.DependencyProperty RevitLinksListProperty = System.Windows.DependencyProperty.Register("RevitLinksList", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkedFileOptionDialog));

        // Revit links list
        public ObservableCollection<RevitLinkModel> RevitLinksList
        {
            get
            {
                return (ObservableCollection<RevitLinkModel>)GetValue(LinkedFileOptionDialog.RevitLinksListProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.RevitLinksListProperty, value);
            }
        }        

        public static readonly System.Windows.DependencyProperty RevitLinkedFilesProperty = System.Windows.DependencyProperty.Register("RevitLinkedFiles", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));

        /// <summary>
        /// Data source for the Revit link grid; RefreshRevitLinkedFiles replaces it with a new
        /// collection each time.
        /// </summary>
        public ObservableCollection<LinkedFile> RevitLinkedFiles
        {
            get
            {
                return (ObservableCollection<LinkedFile>)GetValue(LinkedFileOptionDialog.RevitLinkedFilesProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.RevitLinkedFilesProperty, value);
            }
        }

        /// <summary>
        /// Neither the constructor nor either refresh method sets this property, so it stays null
        /// until code outside this class assigns it.
        /// </summary>
        public static readonly System.Windows.DependencyProperty IFCLinkedFilesProperty = System.Windows.DependencyProperty.Register("IFCLinkedFiles", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));

        public ObservableCollection<LinkedFile> IFCLinkedFiles
        {
            get
            {
                return (ObservableCollection<LinkedFile>)GetValue(LinkedFileOptionDialog.IFCLinkedFilesProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.IFCLinkedFilesProperty, value);
            }
        }

        public static readonly System.Windows.DependencyProperty CADLinkedFilesProperty = System.Windows.DependencyProperty.Register("CADLinkedFiles", typeof(ObservableCollection<CADLinkedFile>), typeof(LinkedFileOptionDialog));

        /// <summary>
        /// Data source for the CAD link grid, replaced on each RefreshCADLinkedFiles call.
        /// </summary>
        public ObservableCollection<CADLinkedFile> CADLinkedFiles
        {
            get
            {
                return (ObservableCollection<CADLinkedFile>)GetValue(LinkedFileOptionDialog.CADLinkedFilesProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.CADLinkedFilesProperty, value);
            }
        }

        public static System.Windows.DependencyProperty SelRevitLinkedFileProperty = System.Windows.DependencyProperty.Register("SelRevitLinkedFile", typeof(LinkedFile), typeof(LinkedFileOptionDialog));
        // selected Linked Revit control
        public LinkedFile SelRevitLinkedFile
        {
            get
            {
                return (LinkedFile)GetValue(LinkedFileOptionDialog.SelRevitLinkedFileProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.SelRevitLinkedFileProperty, value);
            }
        }

        public static System.Windows.DependencyProperty SelCADLinkedFileProperty = System.Windows.DependencyProperty.Register("SelCADLinkedFile", typeof(CADLinkedFile), typeof(LinkedFileOptionDialog));
        // selected Linked CAD control
        public CADLinkedFile SelCADLinkedFile
        {
            get
            {
                return (CADLinkedFile)GetValue(LinkedFileOptionDialog.SelCADLinkedFileProperty);
            }
            set
            {
                SetValue(LinkedFileOptionDialog.SelCADLinkedFileProperty, value);
            }
        }        
        #endregion

        #region RevitLinks Commands

        /// <summary>
        /// Each read of this getter builds a new RelayCommand bound to the same methods, so a
        /// binding that reads it once keeps working.
        /// </summary>
        public ICommand AddRevitLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => AddRevitLink_Execute(), AddRevitLink_CanExecute);
            }
        }

        // always true
        private bool AddRevitLink_CanExecute(Object obj)
        {
            return true;
        }

        // add link to Options of selected opts
        private void AddRevitLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(AddRevitLink_Execute)}");
            AddRevitLink();
        }

        // Add link to Options of selected opts
        private void AddRevitLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(AddRevitLink)}");
            // The handler fields are set before Raise because the handler runs later, on Revit's
            // API thread, and reads vLinkedFileOptionDialog and request at that point; setting
            // them after Raise could let it see the previous request.
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.AddRevitLink;
            m_ExEvent.Raise();
        }
        public ICommand EditRevitLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => EditRevitLink_Execute(), EditRevitLink_CanExecute);
            }
        }

        // can edit one at a time
        private bool EditRevitLink_CanExecute(Object obj)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(EditRevitLink_CanExecute)}");
            // The plain | operator evaluates both sides, so SelectedItems.Count is read even when
            // SelectedItem is null. The result is true only when exactly one row is selected: no
            // row, or two or more, disables the command.
            if ((dgRevitLinks2.SelectedItem == null) | dgRevitLinks2.SelectedItems.Count > 1)
                return false;
            else
            {
                return true;
            }
        }

        // edit link of selected opt
        private void EditRevitLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(EditRevitLink_Execute)}");
            EditRevitLink();
        }

        // edit link in Options of selected opts
        private void EditRevitLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(EditRevitLink)}");
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.EditRevitLink;
            m_ExEvent.Raise();
        }

        // Edit Link - Double Click
        private void dgRevitLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(dgRevitLinks_MouseDoubleClick)}");
            // A double-click with nothing selected is ignored. Unlike the Edit command, this path
            // does not check for a multiple selection.
            if (dgRevitLinks2.SelectedItem != null)
                EditRevitLink();
        }

        public ICommand DeleteRevitLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => DeleteRevitLink_Execute(), DeleteRevitLink_CanExecute);
            }
        }

        // can delete one at a time
        private bool DeleteRevitLink_CanExecute(Object obj)
        {
            // Uses the same single-row rule as editing, so a deletion request always refers to one
            // Revit link row.
            if ((dgRevitLinks2.SelectedItem == null) | dgRevitLinks2.SelectedItems.Count > 1)
                return false;
            else
                return true;
        }

        // delete link of selected opt
        private void DeleteRevitLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(DeleteRevitLink_Execute)}");
            DeleteRevitLink();
        }

        // delete link in Options of selected opts
        private void DeleteRevitLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(DeleteRevitLink)}");
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.DeleteRevitLink;
            m_ExEvent.Raise();
        }

        public ICommand SaveRevitLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => SaveRevitLink_Execute(), SaveRevitLink_CanExecute);
            }
        }

        // can always save
        private bool SaveRevitLink_CanExecute(Object obj)
        {
            return true;
        }

        // save the document
        private void SaveRevitLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(SaveRevitLink_Execute)}");
            // Saving the document is Revit API work, so like the other actions it goes through the
            // external event.
            WaitingForRevit = true;
            // Like the other actions, saving is sent to the handler as a request code and runs
            // only once Revit processes the raised event.
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.SaveRevitLink;
            m_ExEvent.Raise();
        }

        /// <summary>
        /// Follows the same request pattern with the RefreshLabels code, and it also locks the
        /// window through WaitingForRevit.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(RefreshLabels)}");
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.RefreshLabels;
            m_ExEvent.Raise();
        }
        #endregion

        #region CAD Links Commands

        public ICommand AddCADLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => AddCADLink_Execute(), AddCADLink_CanExecute);
            }
        }

        // always true
        private bool AddCADLink_CanExecute(Object obj)
        {
            // Adding a CAD link needs no selection, so the command is always enabled.
            return true;
        }

        // add link to Options of selected opts
        private void AddCADLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(AddCADLink_Execute)}");
            AddCADLink();
        }

        // Add link to Options of selected opts
        private void AddCADLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(AddCADLink)}");
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.AddCADLink;
            m_ExEvent.Raise();
        }

        public ICommand EditCADLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => EditCADLink_Execute(), EditCADLink_CanExecute);
            }
        }

        // can edit one at a time
        private bool EditCADLink_CanExecute(Object obj)
        {
            // Uses the CAD grid and the same exactly-one-selected rule as the Revit commands.
            if ((dgCADLinks2.SelectedItem == null) | dgCADLinks2.SelectedItems.Count > 1)
                return false;
            else
                return true;
        }

        // edit link of selected opt
        private void EditCADLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(EditCADLink_Execute)}");
            EditCADLink();
        }

        // edit link in Options of selected opts
        private void EditCADLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(EditCADLink)}");
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.EditCADLink;
            m_ExEvent.Raise();
        }

        // Edit Link - Double Click
        private void dgCADLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(dgCADLinks_MouseDoubleClick)}");
            // As on the Revit grid, this runs the edit request whenever some row is selected,
            // without the one-row check that the command uses.
            if (dgCADLinks2.SelectedItem != null)
                EditCADLink();
        }

        public ICommand DeleteCADLinkCommand
        {
            get
            {
                return new RelayCommand((a0) => DeleteCADLink_Execute(), DeleteCADLink_CanExecute);
            }
        }

        // can delete one at a time
        private bool DeleteCADLink_CanExecute(Object obj)
        {
            // Deleting is limited to exactly one selected CAD row.
            if ((dgCADLinks2.SelectedItem == null) | dgCADLinks2.SelectedItems.Count > 1)
                return false;
            else
                return true;
        }

        // delete link of selected opt
        private void DeleteCADLink_Execute()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(DeleteCADLink_Execute)}");
            DeleteCADLink();
        }

        // delete link in Options of selected opts
        private void DeleteCADLink()
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionDialog)}.{nameof(DeleteCADLink)}");
            // Reuses the same handler and external event as the Revit actions, so only the request
            // code tells the handler which list and action to process.
            WaitingForRevit = true;
            m_Handler.vLinkedFileOptionDialog = this;
            m_Handler.request = EditLinkedFileOptRequest.DeleteCADLink;
            m_ExEvent.Raise();
        }
        #endregion
    }
}
