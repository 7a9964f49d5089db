/*
 * A window whose view model is built from a Revit document and the window itself. In imperial
 * documents its text boxes accept only digit input, and closing clears the DataContext.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.ViewModels;
using Autodesk.Revit;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for DetailSettings.xaml
    /// </summary>
    public partial class DetailSettings : Window
    {
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
        }

        void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            var viewModel = DataContext as DetailSettingsViewModel;
            if (viewModel is null)
                return;
            // Rejects typed text that does not parse as a whole number, so "7" gets through but
            // "." or "-" is blocked. Other unit systems accept any input.
            if (viewModel.X.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
                e.Handled = !Int32.TryParse(e.Text, out _);
        }

        public DetailSettings(Document doc)
        {
            InitializeComponent();
            DataContext = new DetailSettingsViewModel(doc, this);
        }
    }

}
