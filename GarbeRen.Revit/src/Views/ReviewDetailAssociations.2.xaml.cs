/*
 * Code-behind for a window whose view model keeps lists of selected viewports and detail bubbles.
 * The shared checkbox click handler reads the clicked row's IsSelected and adds or removes its
 * element in the matching list, chosen by whether the row is a ViewPortModel or a
 * DetailBubbleModel. Closing disposes the view model's external event and drops the handler, the
 * DataContext and the application's reference to this window.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class ReviewDetailAssociations : Window
    {
        
        private void Window_Closed(object sender, EventArgs e)
        {
            // Assumes the DataContext is still the view model. Otherwise vm is null and the next
            // line throws.
            ReviewDetailAssociationsViewModel vm = DataContext as ReviewDetailAssociationsViewModel;
            vm.m_ExEvent.Dispose();
            vm.m_ExEvent = null;
            vm.m_Handler = null;
            DataContext = null;
            ExtApp.thisApp.ReviewDetailAssociations = null;
        }
        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociations)}." + $"{nameof(ButtonBase_OnClick)}");
            ReviewDetailAssociationsViewModel vm = DataContext as ReviewDetailAssociationsViewModel;
            // Assumes only checkboxes are wired to this handler. Any other sender fails the cast.
            CheckBox checkBox = (CheckBox)sender;
            // Rows of any other type are ignored.
            if (checkBox.DataContext is ViewPortModel)
            {
                ViewPortModel vpM = checkBox.DataContext as ViewPortModel;
                if (vpM.IsSelected) vm.SelDetails.Add(vpM.ViewPort);
                else
                {
                    // The Contains guard makes unchecking an element that is not in the list a
                    // no-op.
                    if (vm.SelDetails.Contains(vpM.ViewPort)) vm.SelDetails.Remove(vpM.ViewPort);
                } 
            }
            else if (checkBox.DataContext is DetailBubbleModel)
            {
                DetailBubbleModel dbm = checkBox.DataContext as DetailBubbleModel;
                if (dbm.IsSelected) vm.SelBubbles.Add(dbm.AnnoSym);
                else
                {
                    if (vm.SelBubbles.Contains(dbm.AnnoSym)) vm.SelBubbles.Remove(dbm.AnnoSym);
                } 
            }
        }

        public ReviewDetailAssociations(ReviewDetailAssociationsViewModel viewModel)
        {
            InitializeComponent();
            DataContext = viewModel;
        }
    }

}
