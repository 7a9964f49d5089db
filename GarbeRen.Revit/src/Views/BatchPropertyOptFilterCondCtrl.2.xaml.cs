/*
 * Provides the delete button for one filter condition, which removes that condition from its
 * parent filter and then refreshes the filter's display.
 */
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for BatchPropertyOptFilterCondCtrl.xaml
    /// </summary>
    public partial class BatchPropertyOptFilterCondCtrl : UserControl
    {

        private void btnDelCond_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCondCtrl)}.{nameof(btnDelCond_Click)}");

            // The control's DataContext is the condition it shows. That condition holds its parent
            // filter, so it can remove itself from the filter's Conditions and trigger the update.
            BatchPropertyOptFilterCond cond = this.DataContext as BatchPropertyOptFilterCond;
            cond.BatchPropertyOptFilter.Conditions.Remove(cond);
            cond.BatchPropertyOptFilter.UpdateFilterDisplay(null);
        }

        public BatchPropertyOptFilterCondCtrl()
        {
            InitializeComponent();
        }
    }
}
