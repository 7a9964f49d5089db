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
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public partial class SelectTextFromList : Window, IComponentConnector
{
    public static readonly DependencyProperty TextsProperty = DependencyProperty.Register("Texts", typeof(ObservableCollection<string>), typeof(SelectTextFromList));
    public static readonly DependencyProperty SelTextProperty = DependencyProperty.Register("SelText", typeof (string), typeof (SelectTextFromList));
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("btnOk")]
    private Button _btnOk;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [System.Runtime.CompilerServices.AccessedThroughProperty("btnCancel")]
    private Button _btnCancel;
    private bool _contentLoaded;

    public ObservableCollection<string> Texts
    {
        get
        {
            return (ObservableCollection<string>) GetValue(SelectTextFromList.TextsProperty);
        }
        set
        {
            SetValue(SelectTextFromList.TextsProperty, (object) value);
        }
    }

    public string SelText
    {
        get
        {
            return Conversions.ToString(this.GetValue(SelectTextFromList.SelTextProperty));
        }
        set
        {
            this.SetValue(SelectTextFromList.SelTextProperty, (object) value);
        }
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
      Logger.LogDebug($"{"SelectTextFromList"}.{"OkCommand_Execute"}", null);
      this.DialogResult = new bool?(true);
      this.Close();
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
      Logger.LogDebug($"{"SelectTextFromList"}.{"CancelCommand_Execute"}", null);
      this.DialogResult = new bool?(false);
      this.Close();
    }

    public SelectTextFromList(List<string> _texts)
    {
      this.InitializeComponent();
      this.Texts = new ObservableCollection<string>(_texts);
      base.DataContext = (object) this;
    }

    internal virtual Button btnOk
    {
      get
      {
        return this._btnOk;
      }
      [MethodImpl(MethodImplOptions.Synchronized)] set
      {
        this._btnOk = value;
      }
    }

    internal virtual Button btnCancel
    {
      get
      {
        return this._btnCancel;
      }
      [MethodImpl(MethodImplOptions.Synchronized)] set
      {
        this._btnCancel = value;
      }
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
      if (this._contentLoaded)
        return;
      this._contentLoaded = true;
      Application.LoadComponent((object) this, new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/selecttextfromlist.xaml", UriKind.Relative));
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
      if (connectionId == 1)
        this.btnOk = (Button) target;
      else if (connectionId == 2)
        this.btnCancel = (Button) target;
      else
        this._contentLoaded = true;
    }
}
