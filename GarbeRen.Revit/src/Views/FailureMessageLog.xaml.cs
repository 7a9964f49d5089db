/*
 * Shows a list of failure messages in a window. The constructor copies the given list into an
 * observable collection held in a dependency property. It then makes the window its own
 * DataContext, so the XAML binds to RevitFailureMessages and SelRevitFailure directly on it.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    public partial class FailureMessageLog : Window
    {
        public static DependencyProperty RevitFailureMessagesProperty = DependencyProperty.Register("RevitFailureMessages", typeof(ObservableCollection<FailureMessageModel>), typeof(FailureMessageLog));
        public ObservableCollection<FailureMessageModel> RevitFailureMessages
        {
            get
            {
                return (ObservableCollection<FailureMessageModel>)GetValue(RevitFailureMessagesProperty);
            }
            set
            {
                SetValue(RevitFailureMessagesProperty, value);
            }
        }

        public static readonly DependencyProperty SelRevitFailureProperty = DependencyProperty.Register("SelRevitFailure", typeof(FailureMessageModel), typeof(FailureMessageLog));
        public SolveLog SelRevitFailure
        {
            get
            {
                return (SolveLog)GetValue(SelRevitFailureProperty);
            }
            set
            {
                SetValue(SelRevitFailureProperty, value);
            }
        }

        public FailureMessageLog(List<FailureMessageModel> _fms)
        {
            // This call is required by the designer.
            InitializeComponent();

            // The list is copied into a new ObservableCollection, so later adds or removes on the
            // caller's list do not show up in the window.
            RevitFailureMessages = new ObservableCollection<FailureMessageModel>(_fms);
            // XAML bindings resolve against this window's own dependency properties.
            DataContext = this;
        }
    }
}
