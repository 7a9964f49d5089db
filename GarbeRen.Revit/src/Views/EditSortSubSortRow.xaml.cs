/*
 * Window that hands all editing of a sort/sub-sort row to SortSubsortRowViewModel, built from the
 * active document, this window and the parent settings view model, with an optional Revit link.
 */
using System.Windows;
using GarbeRen.Revit.ViewModels;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;


namespace GarbeRen.Revit.Views
{
	/// <summary>
	/// Interaction logic for EditSortSubSortRow.xaml
	/// </summary>
	public partial class EditSortSubSortRow : Window
	{
		public EditSortSubSortRow(Document activeDoc, DetailSettingsViewModel viewModel)
		{
			InitializeComponent();
			this.DataContext = new SortSubsortRowViewModel(activeDoc, this, viewModel);
			
		}

		/// <summary>
		/// Clearing DataContext on close detaches the bindings from the view model.
		/// </summary>
		private void Window_Closed(object sender, System.EventArgs e)
		{
			this.DataContext = null;
		}
		/// <summary>
		/// The view model can ask to skip the dialog through CloseOnStart, and then the window
		/// closes as soon as it loads.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			var vm = this.DataContext as SortSubsortRowViewModel;
			if (vm.CloseOnStart)
				this.Close();

		}

		public EditSortSubSortRow(Document activeDoc, DetailSettingsViewModel viewModel, RevitLinkModel revitLink)
		{
			InitializeComponent();
			this.DataContext = new SortSubsortRowViewModel(activeDoc, this, viewModel, revitLink);
		}
	}
}
