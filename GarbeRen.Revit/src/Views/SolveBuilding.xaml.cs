/*
 * A WPF window for editing a BuildingModel. The model is stored in the Building dependency
 * property, and the window is its own DataContext, so its XAML can bind to Building and to the
 * unit commands. Adding a unit appends a new BuildingUnit and makes it Building.SelUnit. Deleting
 * removes the unit passed as the command parameter.
 */
using System;
using System.Windows;
using System.Windows.Input;
using GarbeRen;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

public partial class SolveBuilding : Window
{
    public static readonly DependencyProperty BuildingProperty = DependencyProperty.Register(nameof (Building), typeof (BuildingModel), typeof (SolveBuilding), (PropertyMetadata) null);

    public BuildingModel Building
    {
        get => (BuildingModel) this.GetValue(SolveBuilding.BuildingProperty);
        set => this.SetValue(SolveBuilding.BuildingProperty, value);
        }

        private void BuildingFile_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{"SolveBuilding"}.{"BuildingFile_Click"}");
        throw new NotSupportedException();
    }

    /// <summary>
    /// Each read of this property builds a new RelayCommand. The command ignores its parameter and
    /// is always enabled.
    /// </summary>
    public ICommand AddUnitCommand => new RelayCommand(new Action<object>(obj => this.AddUnitCommand_Execute()), new Predicate<object>(this.AddUnitCommand_CanExecute));

    private bool AddUnitCommand_CanExecute(object obj) => true;

    private void AddUnitCommand_Execute()
    {
        Logger.LogDebug($"{"SolveBuilding"}.{"AddUnitCommand_Execute"}");
        BuildingUnit buildingUnit = new BuildingUnit();
        this.Building.Units.Add(buildingUnit);
        this.Building.SelUnit = buildingUnit;
    }

    /// <summary>
    /// The command parameter is cast to BuildingUnit, so the binding must pass a unit. The command
    /// is enabled only while Building.Units has at least one entry.
    /// </summary>
    public ICommand DelUnitCommand => new RelayCommand(new Action<object>(obj => this.DelUnitCommand_Execute((BuildingUnit) obj)), new Predicate<object>(this.DelUnitCommand_CanExecute));

    private bool DelUnitCommand_CanExecute(object obj) => this.Building.Units.Count > 0;

    private void DelUnitCommand_Execute(BuildingUnit bu)
    {
        Logger.LogDebug($"{"SolveBuilding"}.{"DelUnitCommand_Execute"}");
        this.Building.Units.Remove(bu);
    }

    public SolveBuilding()
    {
        // InitializeComponent runs first, then Building is assigned. DataContext is set last, so
        // the first binding pass already sees a non-null Building.
        this.InitializeComponent();
        this.Building = new BuildingModel();
        this.DataContext = this;
    }
}
