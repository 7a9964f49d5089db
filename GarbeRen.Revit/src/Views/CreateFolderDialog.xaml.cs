/*
 * A minimal modal dialog whose only logic reports a confirmed folder creation back to the caller.
 */
using System.CodeDom.Compiler;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class CreateFolderDialog : Window, IComponentConnector
    {
        public CreateFolderDialog()
        {
            InitializeComponent();
        }

        private void CreateFolderButton_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("CreateFolderDialog.CreateFolderButton_Click");
            // When the window was opened with ShowDialog, this closes it and makes ShowDialog
            // return true.
            DialogResult = true;
        }
    }
}
