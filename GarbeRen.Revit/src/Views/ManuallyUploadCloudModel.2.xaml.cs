/*
 * Code-behind for a WPF window that takes its view model in the constructor, forwards selection
 * changes to that view model's reload command and clears the DataContext when the window closes.
 */
using System;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views {
	[DesignerGenerated()]
	public partial class ManuallyUploadCloudModel {
		private void ReloadOptSets(object sender, SelectionChangedEventArgs e) {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModel)}.{nameof(ReloadOptSets)}", null);
            // After Window_Closed sets DataContext to null, this check fails and the handler does
            // nothing.
            if (DataContext is GarbeRen.Revit.ViewModels.ManuallyUploadCloudModelViewModel) {
                ((GarbeRen.Revit.ViewModels.ManuallyUploadCloudModelViewModel)DataContext).ReloadOptSetsCommand.Execute(null);
            }
        }
		public ManuallyUploadCloudModel(GarbeRen.Revit.ViewModels.ManuallyUploadCloudModelViewModel viewModel) {
            InitializeComponent();
            DataContext = viewModel;
        }
        void Window_Closed(object sender, EventArgs e) {
			// Detaches the window's bindings from the view model.
			DataContext = null;
        }
	}
}
