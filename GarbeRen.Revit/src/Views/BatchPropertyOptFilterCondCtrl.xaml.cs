/*
 * Code-behind for a filter-condition control whose delete button removes its bound condition from
 * the parent filter's Conditions.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views {
    public partial class BatchPropertyOptFilterCondCtrl : UserControl {

        public BatchPropertyOptFilterCondCtrl() {
            InitializeComponent();
        }

        private void btnDelCond_Click(object sender, RoutedEventArgs e) {
            Logger.LogDebug("BatchPropertyOptFilterCondCtrl" + "." + "btnDelCond_Click");
            var current = DataContext as BatchPropertyOptFilterCond;
            // DataContext must be a BatchPropertyOptFilterCond; otherwise the 'as' cast yields
            // null and this line throws.
            current.BatchPropertyOptFilter.Conditions.Remove(current);
            current.BatchPropertyOptFilter.UpdateFilterDisplay(null);
        }
    }
}
