/*
 * A WPF window that lists a Revit document's Revit and CAD links in two grids and passes each
 * change to Revit through an external event. The constructor stores the document, loads both lists
 * from SettingTools and makes the window its own DataContext, so the XAML binds to the dependency
 * properties declared here. Each add, edit, delete, save or refresh action follows one sequence:
 * set WaitingForRevit, give m_Handler this dialog and a request kind, then raise m_ExEvent. The
 * edit and delete commands are enabled only when exactly one row is selected in the matching grid.
 * ShowErrorReport writes a plain-text report into the project folder and hands the file on for
 * opening.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit;

namespace GarbeRen.Revit.Views;

public partial class LinkedFileOptionDialog : Window
{  
    #region Dependency Commands

    /// <summary>
    /// Backed by RevitLinks2Property, which is registered under the name "RevitLinks" rather than
    /// "RevitLinks2".
    /// </summary>
    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile> RevitLinks2
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile>)GetValue(RevitLinks2Property); }
        set { SetValue(RevitLinks2Property, value); }
    }

    public GarbeRen.Revit.Models.LinkedFile SelRevitLinks
    {
        get { return (GarbeRen.Revit.Models.LinkedFile)GetValue(SelRevitLinksProperty); }
        set { SetValue(SelRevitLinksProperty, value); }
    }

    /// <summary>
    /// Reads the stored value through Conversions.ToBoolean; until something sets it, the
    /// dependency property holds its default of false.
    /// </summary>
    public bool WaitingForRevit { get => Conversions.ToBoolean(GetValue(WaitingForRevitProperty)); set => SetValue(WaitingForRevitProperty, value); }

    public GarbeRen.Revit.Models.LinkedFileOpt EditOpt
    {
        get { return (GarbeRen.Revit.Models.LinkedFileOpt)GetValue(EditOptProperty); }
        set { SetValue(EditOptProperty, value); }
    }

    /// <summary>
    /// Reads the stored value through Conversions.ToInteger; until something sets it, the value is
    /// the default 0.
    /// </summary>
    public int SelElemCount { get => Conversions.ToInteger(GetValue(SelElemCountProperty)); set => SetValue(SelElemCountProperty, value); }

    public GarbeRen.Revit.Models.LinkedFileOptCond SelCond
    {
        get { return (GarbeRen.Revit.Models.LinkedFileOptCond)GetValue(SelCondProperty); }
        set { SetValue(SelCondProperty, value); }
    }

    public string revitLinkedFilePathName { get => Conversions.ToString(GetValue(revitLinkedFilePathNameProperty)); set => SetValue(revitLinkedFilePathNameProperty, value); }

    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel> RevitLinksList
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel>)GetValue(RevitLinksListProperty); }
        set { SetValue(RevitLinksListProperty, value); }
    }

    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile> RevitLinkedFiles
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile>)GetValue(RevitLinkedFilesProperty); }
        set { SetValue(RevitLinkedFilesProperty, value); }
    }

    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile> IFCLinkedFiles
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.LinkedFile>)GetValue(IFCLinkedFilesProperty); }
        set { SetValue(IFCLinkedFilesProperty, value); }
    }

    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.CADLinkedFile> CADLinkedFiles
    {
        get { return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Revit.Models.CADLinkedFile>)GetValue(CADLinkedFilesProperty); }
        set { SetValue(CADLinkedFilesProperty, value); }
    }

    public GarbeRen.Revit.Models.LinkedFile SelRevitLinkedFile
    {
        get { return (GarbeRen.Revit.Models.LinkedFile)GetValue(SelRevitLinkedFileProperty); }
        set { SetValue(SelRevitLinkedFileProperty, value); }
    }

    public GarbeRen.Revit.Models.CADLinkedFile SelCADLinkedFile
    {
        get { return (GarbeRen.Revit.Models.CADLinkedFile)GetValue(SelCADLinkedFileProperty); }
        set { SetValue(SelCADLinkedFileProperty, value); }
    }

    #endregion

    public View ActiveView;
    public string lspecFile;
    /// <summary>
    /// The document whose links are listed; assigned once in the constructor and read by both
    /// refresh methods and by ShowErrorReport to find the project folder.
    /// </summary>
    private Document doc;
    /// <summary>
    /// After each RefreshRevitLinkedFiles this refers to the same collection instance as
    /// RevitLinkedFiles, because the assignment copies the reference, not the items.
    /// </summary>
    private ObservableCollection<LinkedFile> rvtLinksList;
    
    private void Close_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug("LinkedFileOptionDialog.Close_Click");
        Close();
    }

    /// <summary>
    /// Builds a text report with the user name, a timestamp, the header, a count line and then one
    /// line per message. For example, NumSelected 5 and NumUpdated 3 produce "3 of 5 link paths
    /// updated." An empty ReportMessages list still writes the header and count lines.
    /// </summary>
    private void ShowErrorReport(string Header, int NumSelected, int NumUpdated, List<string> ReportMessages)
    {
        Logger.LogDebug("LinkedFileOptionDialog.ShowErrorReport");
        // The report is written into the directory that GarbeRenDefaults returns for this
        // document, so doc must already be set.
        DirectoryInfo projDir = GarbeRenDefaults.GetProjectDir(doc);
        string rvtPath = projDir.FullName + @"\" + "Repath Link Errors.txt";
        try
        {
          // Deleting any existing file first means each report replaces the previous one instead
          // of adding to it.
          if (File.Exists(rvtPath))
            File.Delete(rvtPath);
          using (var streamWriter = File.CreateText(rvtPath))
          {
            streamWriter.WriteLine("User = " + Environment.UserName);
            streamWriter.WriteLine("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss"));
            streamWriter.WriteLine(Header);
            streamWriter.WriteLine(Conversions.ToString(NumUpdated) + " of " + Conversions.ToString(NumSelected) + " link paths updated.");
            streamWriter.WriteLine();
            foreach (var str in ReportMessages)
              streamWriter.WriteLine(str);
          }
          // Called after the using block has disposed the writer, so all text is flushed to disk
          // before the file is passed on.
          BackwardCompatibleFactory.ProcessStart(rvtPath);
        }
        catch (Exception ex)
        {
          Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("showing the error report");
            Logger.LogError("ShowErrorReport", ex);
          ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Replaces the whole collection instead of clearing and refilling it, so a single change to
    /// the dependency property makes bound grids rebind to the new list.
    /// </summary>
    public void RefreshRevitLinkedFiles(string action = "")
    {
        Logger.LogDebug("LinkedFileOptionDialog.RefreshRevitLinkedFiles");
        RevitLinkedFiles = new ObservableCollection<LinkedFile>(SettingTools.GetRevitLinkedFiles(doc));
        rvtLinksList = RevitLinkedFiles;
    }

    /// <summary>
    /// Uses the same replace-the-collection approach as RefreshRevitLinkedFiles, this time for the
    /// CAD grid.
    /// </summary>
    public void RefreshCADLinkedFiles(string action = "")
    {
        Logger.LogDebug("LinkedFileOptionDialog.RefreshCADLinkedFiles");
        CADLinkedFiles = new ObservableCollection<CADLinkedFile>(SettingTools.GetCADLinkedFiles(doc));
    }

    /// <summary>
    /// Each read of this property builds a new RelayCommand around the execute and can-execute
    /// methods below.
    /// </summary>
    public ICommand AddRevitLinkCommand
    {
        get => new RelayCommand(delegate {
            AddRevitLink_Execute();
        }, AddRevitLink_CanExecute);
    }
    /// <summary>
    /// Adding a link needs no selection, so this command is always enabled.
    /// </summary>
    private bool AddRevitLink_CanExecute(object obj)
    {
        return true;
    }
    private void AddRevitLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.AddRevitLink_Execute");
        AddRevitLink();
    }
    /// <summary>
    /// Revit API calls cannot run from this modeless window, so the request is queued:
    /// ExternalEvent.Raise returns at once, and the handler runs later in Revit's API context. The
    /// handler's dialog reference and request kind must both be set before Raise, because the
    /// handler reads them when it runs. Nothing in this class sets WaitingForRevit back to false.
    /// </summary>
    private void AddRevitLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.AddRevitLink");
        WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.AddRevitLink;
        this.m_ExEvent.Raise();
    }

    public ICommand EditRevitLinkCommand
    {
        get => new RelayCommand(delegate {
            EditRevitLink_Execute();
        }, EditRevitLink_CanExecute);
    }
    /// <summary>
    /// Enabled only for exactly one selected row. A null SelectedItem covers the no-selection case,
    /// and a count above one covers multi-selection; for example, two selected rows give false.
    /// </summary>
    private bool EditRevitLink_CanExecute(object obj)
    {
        Logger.LogDebug("LinkedFileOptionDialog.EditRevitLink_CanExecute");
        if (dgRevitLinks2.SelectedItem == null || dgRevitLinks2.SelectedItems.Count > 1)
        {
            return false;
        }
        return true;
    }
    private void EditRevitLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.EditRevitLink_Execute");
        EditRevitLink();
    }
    private void EditRevitLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.EditRevitLink");
	      WaitingForRevit = true;
      this.m_Handler.vLinkedFileOptionDialog = this;
      this.m_Handler.request = EditLinkedFileOptRequest.EditRevitLink;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// This handler checks only that a row is selected, so it raises the edit request even when
    /// several rows are selected, a case in which the edit command itself would be disabled.
    /// </summary>
    private void dgRevitLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug("LinkedFileOptionDialog.dgRevitLinks_MouseDoubleClick");
        if (dgRevitLinks2.SelectedItem != null)
        {
            this.EditRevitLink();
        }
    }

    public ICommand DeleteRevitLinkCommand
    {
        get => new RelayCommand(delegate {
            DeleteRevitLink_Execute();
        }, DeleteRevitLink_CanExecute);
    }
    /// <summary>
    /// Uses the same single-row rule as editing, so deleting several links at once is never offered
    /// through this command.
    /// </summary>
    private bool DeleteRevitLink_CanExecute(object obj)
    {
        if (dgRevitLinks2.SelectedItem == null || dgRevitLinks2.SelectedItems.Count > 1)
        {
            return false;
        }
        return true;
    }
    private void DeleteRevitLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.DeleteRevitLink_Execute");
        DeleteRevitLink();
    }
    private void DeleteRevitLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.DeleteRevitLink");
        WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.DeleteRevitLink;
        this.m_ExEvent.Raise();
    }

    public ICommand SaveRevitLinkCommand
    {
        get => new RelayCommand(delegate {
            SaveRevitLink_Execute();
        }, SaveRevitLink_CanExecute);
    }
    /// <summary>
    /// Saving needs no selection, so this command is always enabled.
    /// </summary>
    private bool SaveRevitLink_CanExecute(object obj)
    {
        return true;
    }
    private void SaveRevitLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.SaveRevitLink_Execute");
        // Saving the document is Revit API work, so like the other actions it goes through the
        // external event.
        WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.SaveRevitLink;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// Queues a RefreshLabels request with the same sequence as the other actions: set the waiting
    /// flag, then the dialog reference and request kind, then raise the event.
    /// </summary>
    private void RefreshLabels()
    {
        Logger.LogDebug("LinkedFileOptionDialog.RefreshLabels");
    WaitingForRevit = true;
    this.m_Handler.vLinkedFileOptionDialog = this;
    this.m_Handler.request = EditLinkedFileOptRequest.RefreshLabels;
    this.m_ExEvent.Raise();
    }

    public ICommand AddCADLinkCommand
    {
        get => new RelayCommand(delegate {
            AddCADLink_Execute();
        }, AddCADLink_CanExecute);
    }
    /// <summary>
    /// As with Revit links, adding a CAD link needs no selection.
    /// </summary>
    private bool AddCADLink_CanExecute(object obj)
    {
        return true;
    }
    private void AddCADLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.AddCADLink_Execute");
        AddCADLink();
    }
    private void AddCADLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.AddCADLink");
        WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.AddCADLink;
        this.m_ExEvent.Raise();
    }

    public ICommand EditCADLinkCommand
    {
        get => new RelayCommand(delegate {
            EditCADLink_Execute();
        }, EditCADLink_CanExecute);
    }
    /// <summary>
    /// Enabled only when exactly one row of the CAD grid is selected; the Revit-link grid's
    /// selection has no effect here.
    /// </summary>
    private bool EditCADLink_CanExecute(object obj)
    {
        if (dgCADLinks2.SelectedItem == null || dgCADLinks2.SelectedItems.Count > 1)
        {
            return false;
        }
        return true;
    }
    private void EditCADLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.EditCADLink_Execute");
        EditCADLink();
    }

    private void EditCADLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.EditCADLink");
	      WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.EditCADLink;
        this.m_ExEvent.Raise();
    }

    /// <summary>
    /// As with the Revit grid, only a non-null SelectedItem is checked before the edit request is
    /// raised.
    /// </summary>
    private void dgCADLinks_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug("LinkedFileOptionDialog.dgCADLinks_MouseDoubleClick");
        if (dgCADLinks2.SelectedItem != null)
        {
            this.EditCADLink();
        }
    }

    public ICommand DeleteCADLinkCommand
    {
        get => new RelayCommand(delegate {
            DeleteCADLink_Execute();
        }, DeleteCADLink_CanExecute);
    }
    /// <summary>
    /// Uses the same single-row rule as editing a CAD link.
    /// </summary>
    private bool DeleteCADLink_CanExecute(object obj)
    {
        if (dgCADLinks2.SelectedItem == null || dgCADLinks2.SelectedItems.Count > 1)
        {
            return false;
        }
        return true;
    }
    private void DeleteCADLink_Execute()
    {
        Logger.LogDebug("LinkedFileOptionDialog.DeleteCADLink_Execute");
        DeleteCADLink();
    }

    private void DeleteCADLink()
    {
        Logger.LogDebug("LinkedFileOptionDialog.DeleteCADLink");
        WaitingForRevit = true;
        this.m_Handler.vLinkedFileOptionDialog = this;
        this.m_Handler.request = EditLinkedFileOptRequest.DeleteCADLink;
        this.m_ExEvent.Raise();
    }

    public LinkedFileOpt OriginalOpt;
    /// <summary>
    /// Both flags start as false in the constructor.
    /// </summary>
    public bool IsDirty;
    public bool IsValid;
    public string revitLinkedFilePath;
    /// <summary>
    /// Every action method dereferences m_Handler and m_ExEvent, so whoever creates the dialog must
    /// assign both before any command or double-click can run.
    /// </summary>
    public EditLinkedFiledOptHandler m_Handler;
    public Autodesk.Revit.UI.ExternalEvent m_ExEvent;

    #region Dependancy Properties

    /// <summary>
    /// Each registration names this window as the owner type and gives no metadata, so
    /// reference-type properties default to null, WaitingForRevit to false and SelElemCount to 0.
    /// </summary>
    public static readonly DependencyProperty RevitLinks2Property =
        DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty SelRevitLinksProperty =
        DependencyProperty.Register("SelRevitLinks", typeof(LinkedFile), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty WaitingForRevitProperty =
        DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty EditOptProperty =
        DependencyProperty.Register("EditOpt", typeof(LinkedFileOpt), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty SelElemCountProperty =
        DependencyProperty.Register("SelElemCount", typeof(int), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty SelCondProperty =
        DependencyProperty.Register("SelCond", typeof(LinkedFileOptCond), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty revitLinkedFilePathNameProperty =
        DependencyProperty.Register("revitLinkedFilePathName", typeof(string), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty RevitLinksListProperty =
        DependencyProperty.Register("RevitLinksList", typeof(ObservableCollection<RevitLinkModel>), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty RevitLinkedFilesProperty =
        DependencyProperty.Register("RevitLinkedFiles", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty IFCLinkedFilesProperty =
        DependencyProperty.Register("IFCLinkedFiles", typeof(ObservableCollection<LinkedFile>), typeof(LinkedFileOptionDialog));

    public static readonly DependencyProperty CADLinkedFilesProperty =
        DependencyProperty.Register("CADLinkedFiles", typeof(ObservableCollection<CADLinkedFile>), typeof(LinkedFileOptionDialog));

    public static DependencyProperty SelRevitLinkedFileProperty =
        DependencyProperty.Register("SelRevitLinkedFile", typeof(LinkedFile), typeof(LinkedFileOptionDialog));

    public static DependencyProperty SelCADLinkedFileProperty =
        DependencyProperty.Register("SelCADLinkedFile", typeof(CADLinkedFile), typeof(LinkedFileOptionDialog));

    #endregion Dependancy Properties

    #region Constructor

    /// <summary>
    /// InitializeComponent runs first so the named grids exist before any binding or command can
    /// query them. doc is assigned before the two refresh calls because both read it. The empty
    /// collections are then replaced by the loaded lists. DataContext is set last, so bindings
    /// resolve against fully loaded properties.
    /// </summary>
    public LinkedFileOptionDialog(Document _doc)
    {
        IsDirty = false;
        IsValid = false;
        InitializeComponent();
        doc = _doc;
        // EditOpt starts as a LinkedFileOpt built from a null argument.
        EditOpt = new LinkedFileOpt(null);
        RevitLinkedFiles = new ObservableCollection<LinkedFile>();
        CADLinkedFiles = new ObservableCollection<CADLinkedFile>();
        RefreshRevitLinkedFiles();
        RefreshCADLinkedFiles();
        DataContext = this;
    }

    #endregion Constructor
}
