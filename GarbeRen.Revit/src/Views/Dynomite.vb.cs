using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class Dynomite : Window, System.Windows.Markup.IComponentConnector
{

    public DynomiteHandler m_Handler;

    public ExternalEvent m_ExEvent;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("tvScripts")]
    private TreeView _tvScripts;

    private bool _contentLoaded;

    public static readonly System.Windows.DependencyProperty WaitingForRevitProperty = System.Windows.DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(Dynomite));

    public static readonly System.Windows.DependencyProperty SelFolderProperty = System.Windows.DependencyProperty.Register("SelFolder", typeof(FolderModel), typeof(Dynomite));

    public bool WaitingForRevit
    {
        get
        {
            return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
        }

        set
        {
            SetValue(WaitingForRevitProperty, value);
        }
    }

    public FolderModel SelFolder
    {
        get
        {
            return (FolderModel)GetValue(SelFolderProperty);
        }

        set
        {
            SetValue(SelFolderProperty, value);
        }
    }
    private void SelFolder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "Dynomite", "SelFolder_Click"));
        var b = new System.Windows.Forms.FolderBrowserDialog();
        if (b.ShowDialog() == System.Windows.Forms.DialogResult.OK)
        {
            var di = new System.IO.DirectoryInfo(b.SelectedPath);
            SelFolder = new FolderModel(di.Name);
            SelFolder.DirInfo = new System.IO.DirectoryInfo(b.SelectedPath);
        }
        RefreshAll();
    }

    public void RefreshAll()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "Dynomite", "RefreshAll"));
        FolderModel sel = SelFolder;
        GetRecursiveFiles(ref sel);
        SelFolder = sel;
    }

    private void GetRecursiveFiles(ref FolderModel fld)
    {
        var subfolders = fld.DirInfo.GetDirectories();
        foreach (var subfolder in subfolders)
        {
            var sfm = new FolderModel(subfolder.Name);
            sfm.DirInfo = subfolder;
            fld.Folders.Add(sfm);
            GetRecursiveFiles(ref sfm);
        }

        var fls = fld.DirInfo.GetFiles("*.dyn");
        foreach (var fl in fls)
        {
            var fm = new FileModel();
            fm.FileInfo = fl;
            fm.Name = fl.Name;
            fld.Files.Add(fm);
        }
    }

    public ICommand ExecuteScriptCommand
    {
        get
        {
            return new RelayCommand(new Action<object>(this.ExecuteScriptCommand_Execute),
                        new Predicate<object>(this.ExecuteScriptCommand_CanExecute));
        }
    }

    private bool ExecuteScriptCommand_CanExecute(object obj)
    {
        if (tvScripts.SelectedItem is FileModel) return true;
        return false;
    }

    private void ExecuteScriptCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "Dynomite", "ExecuteScriptCommand_Execute"));
        this.WaitingForRevit = true;
        this.m_Handler.vDynomite = this;
        this.m_Handler.request = DynomiteRequest.Execute;
        this.m_ExEvent.Raise();
    }
    public Dynomite()
    {
        this.InitializeComponent();
        this.SelFolder = new FolderModel();
        this.DataContext = this;
    }

    internal virtual TreeView tvScripts
    {
        get { return _tvScripts; }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set { _tvScripts = value; }
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (this._contentLoaded)
        {
            return;
        }
        this._contentLoaded = true;
        Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/dynomite.xaml", UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocator);
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        switch (connectionId)
        {
            case 1:
                ((Button)target).Click += new RoutedEventHandler(SelFolder_Click);
                break;
            case 2:
                tvScripts = (TreeView)target;
                break;
            default:
                _contentLoaded = true;
                break;
        }
    }
}
