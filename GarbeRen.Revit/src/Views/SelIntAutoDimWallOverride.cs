#pragma warning disable
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class SelIntAutoDimWallOverride : Window, IComponentConnector
{
    public SelIntAutoDimWallOverrideHandler m_Handler;
    public ExternalEvent m_ExEvent;
    public Autodesk.Revit.DB.View ActiveView;
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof (bool), typeof (SelIntAutoDimWallOverride));
    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof (int), typeof (SelIntAutoDimWallOverride));
    public static readonly DependencyProperty OptsProperty = DependencyProperty.Register("Opts", typeof (ObservableCollection<IntAutoDimWallOverride>), typeof (SelIntAutoDimWallOverride));
    public static readonly DependencyProperty SelOptProperty = DependencyProperty.Register("SelOpt", typeof (IntAutoDimWallOverride), typeof (SelIntAutoDimWallOverride), (PropertyMetadata) new FrameworkPropertyMetadata(new PropertyChangedCallback(SelIntAutoDimWallOverride.OnSelOptChanged)));
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("lbOpts")]
    private ListBox _lbOpts;
    private bool _contentLoaded;

    public bool WaitingForRevit
    {
      get
      {
        return Conversions.ToBoolean(this.GetValue(SelIntAutoDimWallOverride.WaitingForRevitProperty));
      }
      set
      {
        this.SetValue(SelIntAutoDimWallOverride.WaitingForRevitProperty, (object) value);
      }
    }

    public int SelElemCount
    {
      get
      {
        return Conversions.ToInteger(this.GetValue(SelIntAutoDimWallOverride.SelElemCountProperty));
      }
      set
      {
        this.SetValue(SelIntAutoDimWallOverride.SelElemCountProperty, (object) value);
      }
    }

    public ObservableCollection<IntAutoDimWallOverride> Opts
    {
      get
      {
        return (ObservableCollection<IntAutoDimWallOverride>) this.GetValue(SelIntAutoDimWallOverride.OptsProperty);
      }
      set
      {
        this.SetValue(SelIntAutoDimWallOverride.OptsProperty, (object) value);
      }
    }

    public IntAutoDimWallOverride SelOpt
    {
      get
      {
        return (IntAutoDimWallOverride) this.GetValue(SelIntAutoDimWallOverride.SelOptProperty);
      }
      set
      {
        this.SetValue(SelIntAutoDimWallOverride.SelOptProperty, (object) value);
      }
    }

    private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"OnSelOptChanged"}", null);
      SelIntAutoDimWallOverride dimWallOverride = (SelIntAutoDimWallOverride) d;
      dimWallOverride.WaitingForRevit = true;
      dimWallOverride.m_Handler.request = SelIntAutoDimWallOverrideRequest.SelChanged;
      dimWallOverride.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
      this.SelOpt = this.Opts[0];
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
      if (!this.WaitingForRevit)
        return;
      e.Cancel = true;
    }

    private void Window_Closed(object sender, EventArgs e)
    {
      base.DataContext = null;
      this.m_ExEvent.Dispose();
      this.m_ExEvent = null;
      this.m_Handler = null;
      ExtApp.thisApp.SelIntAutoDimWallOverride = null;
    }

    private void EditOption(object sender, MouseButtonEventArgs e)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"EditOption"}", null);
      this.WaitingForRevit = true;
      this.m_Handler.request = SelIntAutoDimWallOverrideRequest.ShowEditDialog;
      this.m_ExEvent.Raise();
    }

    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"Cancel_Click"}", null);
      this.Close();
    }

    public ICommand OkCommand
    {
        get
        {
            return (ICommand)new RelayCommand((Action<object>)(obj => this.OkCommand_Execute(obj)), (Predicate<object>)(obj => this.OkCommand_CanExecute(obj)));
        }
    }

    private bool OkCommand_CanExecute(object obj)
    {
      return true;
    }

    private void OkCommand_Execute(object obj)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"OkCommand_Execute"}", null);
      this.EditOption((object) null, (MouseButtonEventArgs) null);
    }

    public ICommand CancelCommand
    {
        get
        {
            return (ICommand)new RelayCommand((Action<object>)(obj => this.CancelCommand_Execute(obj)), (Predicate<object>)(obj => this.CancelCommand_CanExecute(obj)));
        }
    }

    private bool CancelCommand_CanExecute(object obj)
    {
      return true;
    }

    private void CancelCommand_Execute(object obj)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"CancelCommand_Execute"}", null);
      this.Close();
    }

    public ICommand DeleteCommand
    {
        get
        {
            return (ICommand)new RelayCommand((Action<object>)(obj => this.DeleteCommand_Execute(obj)), (Predicate<object>)(obj => this.DeleteCommand_CanExecute(obj)));
        }
    }

    private bool DeleteCommand_CanExecute(object obj)
    {
      if (this.SelOpt == null)
        return false;
      using (IEnumerator<ViewModel> enumerator = this.SelOpt.Views.GetEnumerator())
      {
        while (enumerator.MoveNext())
        {
          ViewModel current = enumerator.Current;
          if (current.IsChecked.GetValueOrDefault())
            return true;
        }
      }
      return false;
    }

    private void DeleteCommand_Execute(object obj)
    {
      Logger.LogDebug($"{"SelIntAutoDimWallOverride"}.{"DeleteCommand_Execute"}", null);
      if (MessageBox.Show("Remove Wall Override from (" + Conversions.ToString(this.SelOpt.Elems.Count) + ") wall(s)?", "Remove Wall Override(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
        return;
      this.WaitingForRevit = true;
      this.m_Handler.request = SelIntAutoDimWallOverrideRequest.RemoveOpt;
      this.m_ExEvent.Raise();
    }

    public SelIntAutoDimWallOverride(Autodesk.Revit.DB.View v)
    {
      this.InitializeComponent();
      this.ActiveView = v;
      this.Opts = new ObservableCollection<IntAutoDimWallOverride>();
      this.DataContext = (object) this;
    }

    internal virtual ListBox lbOpts
    {
      get
      {
        return this._lbOpts;
      }
      [MethodImpl(MethodImplOptions.Synchronized)] set
      {
        this._lbOpts = value;
      }
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
      if (this._contentLoaded)
        return;
      this._contentLoaded = true;
      Application.LoadComponent((object) this, new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/selintautodimwalloverride.xaml", UriKind.Relative));
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
      switch (connectionId)
      {
        case 1:
          ((Window) target).Loaded += new RoutedEventHandler(this.Window_Loaded);
          ((Window) target).Closed += new EventHandler(this.Window_Closed);
          ((Window) target).Closing += new System.ComponentModel.CancelEventHandler(this.Window_Closing);
          break;
        case 2:
          this.lbOpts = (ListBox) target;
          this.lbOpts.MouseDoubleClick += new MouseButtonEventHandler(this.EditOption);
          break;
        default:
          this._contentLoaded = true;
          break;
      }
    }
}
