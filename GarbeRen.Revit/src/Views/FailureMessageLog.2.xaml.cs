/*
 * Shows a list of Revit failure messages in a window. The constructor puts the given messages into
 * an observable collection held in a dependency property. It then makes the window its own data
 * context, so the XAML binds directly to the message list and the selected-entry property.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

public partial class FailureMessageLog
{
  public static DependencyProperty RevitFailureMessagesProperty = DependencyProperty.Register("RevitFailureMessages", typeof(ObservableCollection<FailureMessageModel>), typeof(FailureMessageLog));
  public ObservableCollection<FailureMessageModel> RevitFailureMessages
  {
    get => (ObservableCollection<FailureMessageModel>)GetValue(RevitFailureMessagesProperty);

    set => SetValue(RevitFailureMessagesProperty, value);
  }

  public static readonly DependencyProperty SelRevitFailureProperty = DependencyProperty.Register("SelRevitFailure", typeof(FailureMessageModel), typeof(FailureMessageLog));
  public SolveLog SelRevitFailure
  {
    get => (SolveLog)GetValue(SelRevitFailureProperty);

    set => SetValue(SelRevitFailureProperty, value);
  }

  public FailureMessageLog(List<FailureMessageModel> _fms)
  {
    InitializeComponent();
    // The collection constructor copies the list's items, so adding to or removing from the
    // caller's list afterwards does not change what the window shows.
    this.RevitFailureMessages = new ObservableCollection<FailureMessageModel>(_fms);
    this.DataContext = this;
  }
}
