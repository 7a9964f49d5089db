/*
 * Code-behind for a user control whose command appends a new filter condition to the
 * BatchPropertyOptFilter bound as its DataContext, then refreshes that filter's display.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class BatchPropertyOptFilterCtrl : UserControl
    {
        public ICommand AddCondCommand
        {
            get
            {
                // The getter builds a new RelayCommand on each read; the command parameter is
                // ignored and CanExecute always returns true.
                return new RelayCommand(new Action<object>(param => this.AddCondCommand_Execute()), AddCondCommand_CanExecute);
            }
        }
        private bool AddCondCommand_CanExecute(object obj)
        {
            return true;
        }
        private void AddCondCommand_Execute()
        {
            string msg = nameof(BatchPropertyOptFilterCtrl) + "." + nameof(AddCondCommand_Execute);
            Logger.LogDebug(msg); ;            

            // Requires DataContext to be a BatchPropertyOptFilter, since the as-cast yields null
            // for any other type.
            var unit = this.DataContext as BatchPropertyOptFilter;
            var newFilterCond = new BatchPropertyOptFilterCond(unit);

            // The condition is added before UpdateFilterDisplay runs, so the refresh sees the
            // grown list.
            unit.Conditions.Add(newFilterCond);
            unit.UpdateFilterDisplay();
            return;
        }

        public BatchPropertyOptFilterCtrl()
        {
            // This call is required by the designer.
            this.InitializeComponent();
        }
    }
}
