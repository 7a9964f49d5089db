/*
 * Backs a user control whose command appends a new condition to the BatchPropertyOptFilter held in
 * its DataContext and then refreshes that filter's display.
 */
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views;

public partial class BatchPropertyOptFilterCtrl : UserControl
{
    #region ICommand

    /// <summary>
    /// Each read of this property builds a new RelayCommand, and its CanExecute always returns
    /// true.
    /// </summary>
    public ICommand AddCondCommand => new RelayCommand(_ => AddCondCommand_Execute(), AddCondCommand_CanExecute);

    public BatchPropertyOptFilterCtrl()
    {
        InitializeComponent();
    }

    private bool AddCondCommand_CanExecute(object obj)
    {
        return true;
    }

    private void AddCondCommand_Execute()
    {
        const string c_name = $"{nameof(BatchPropertyOptFilterCtrl)}.{nameof(AddCondCommand_Execute)}";
        Logger.LogDebug(c_name);
        // DataContext must be a BatchPropertyOptFilter here, because the as-cast gives null for
        // any other object and the next lines use the result directly.
        var batchPropertyOptFilter = DataContext as BatchPropertyOptFilter;
        // The new condition is given its owning filter before it is added, and the display is
        // updated only after the add.
        var batchPropertyOptFilterCond = new BatchPropertyOptFilterCond(batchPropertyOptFilter);
        batchPropertyOptFilter.Conditions.Add(batchPropertyOptFilterCond);
        batchPropertyOptFilter.UpdateFilterDisplay();
    }

    #endregion ICommand
}
