using System.Windows;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Assigns a detail (a drafting view of the master detail project) to the selected detail
    /// bubbles. Opened modeless from the ribbon (Save and Close go through Revit's external event)
    /// or as a dialog from the detail browser (Save and Close end the dialog).
    /// </summary>
    public partial class EditDetailBubble : Window
    {
        public EditDetailBubble(EditDetailBubbleViewModel viewModel)
        {
            InitializeComponent();
            DataContext = viewModel;
            // The modeless window opened from the ribbon is forgotten when it closes, so Assign
            // Detail opens a new one next time.
            Closed += (s, e) =>
            {
                if (ExtApp.thisApp?.EditDetailBubble != this) return;
                viewModel.m_ExEvent?.Dispose();
                ExtApp.thisApp.EditDetailBubble = null;
            };
        }

        /// <summary>
        /// The parameter of the Save and Close commands: this window when it runs as a dialog, null
        /// when modeless.
        /// </summary>
        public Window DialogWindow => (DataContext as EditDetailBubbleViewModel)?.IsModalDialog == true ? this : null;

        private void tvDetails_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (DataContext is EditDetailBubbleViewModel vm)
                vm.SelDetail = e.NewValue as ViewDraftingModel;
        }
    }
}
