/*
 * Code-behind for a window whose DataContext is a ReviewDetailAssociationsViewModel passed to the
 * constructor. Check box clicks copy each row's IsSelected state into the view model's
 * selected-viewport or selected-bubble list. Closing disposes the view model's external event and
 * clears the app's reference to the window.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Properties;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;
using R = GarbeRen.Common.Properties.Resources;
using MsgBox = System.Windows.MessageBox;
using Color = System.Windows.Media.Color;
using GarbeRen.Revit.Views;
using Document = Autodesk.Revit.DB.Document;
using MessageBox = System.Windows.MessageBox;
using Image = System.Windows.Controls.Image;
using TreeView = System.Windows.Controls.TreeView;
using TreeViewItem = System.Windows.Controls.TreeViewItem;
using View = Autodesk.Revit.DB.View;

namespace GarbeRen.Revit.Views
{
    public partial class ReviewDetailAssociations
    {

        private void Window_Closed(object sender, EventArgs e)
        {
            // The as-cast yields null if DataContext was replaced, and the next line would then
            // throw. The view model must therefore still be attached when the window closes.
            ReviewDetailAssociationsViewModel vm = this.DataContext as ReviewDetailAssociationsViewModel;
            vm.m_ExEvent.Dispose();
            vm.m_ExEvent = null;
            vm.m_Handler = null;

            this.DataContext = null;

            ExtApp.thisApp.ReviewDetailAssociations = null;
        }

        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ReviewDetailAssociations)}.{nameof(ButtonBase_OnClick)}");
            ReviewDetailAssociationsViewModel VM = this.DataContext as ReviewDetailAssociationsViewModel;
            CheckBox CheckBox = (CheckBox)sender;
            var Item = CheckBox.DataContext;
            // The clicked check box's DataContext is its row item; rows of any other type are
            // ignored.
            if (Item is ViewPortModel)
            {
                ViewPortModel detail = Item as ViewPortModel;
                // A selected row adds its viewport to SelDetails, while a cleared row removes it
                // only when it is present.
                if (detail.IsSelected)
                    VM.SelDetails.Add(detail.ViewPort);
                else
                {
                    if (VM.SelDetails.Contains(detail.ViewPort))
                        VM.SelDetails.Remove(detail.ViewPort);
                }
            }
            else if (Item is DetailBubbleModel)
            {
                DetailBubbleModel bubble = Item as DetailBubbleModel;
                // Same pattern for annotation bubbles, tracked by AnnoSym in SelBubbles.
                if (bubble.IsSelected)
                    VM.SelBubbles.Add(bubble.AnnoSym);
                else
                {
                    if (VM.SelBubbles.Contains(bubble.AnnoSym))
                        VM.SelBubbles.Remove(bubble.AnnoSym);
                }
            }
        }

        public ReviewDetailAssociations(ReviewDetailAssociationsViewModel viewModel)
        {
            this.InitializeComponent();
            this.DataContext = viewModel;
        }
    }
}
