/*
 * Holds a building's file path, its collection of units and the currently selected unit as WPF
 * dependency properties for binding.
 */
using GarbeRen.Common;
using Newtonsoft.Json;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Xml.Serialization;

namespace GarbeRen.Revit.Models
{
    public class BuildingModel: DependencyObject
    {
        public static readonly DependencyProperty FilePathProperty =
            DependencyProperty.Register(nameof(FilePath), typeof(string), typeof(BuildingModel));
        public string FilePath
        {
            // Convert.ToString turns an unset value into "", so FilePath is never null when read.
            get => System.Convert.ToString(GetValue(FilePathProperty));
            set => SetValue(FilePathProperty, value);
        }

        public static readonly DependencyProperty UnitsProperty =
            DependencyProperty.Register(nameof(Units), typeof(ObservableCollection<BuildingUnit>), typeof(BuildingModel));
        public ObservableCollection<BuildingUnit> Units
        {
            get => (ObservableCollection<BuildingUnit>)GetValue(UnitsProperty);
            set => SetValue(UnitsProperty, value);
        }

        public static readonly DependencyProperty SelUnitProperty =
            DependencyProperty.Register("SelUnit", typeof(BuildingUnit), typeof(BuildingModel));
        /// <summary>
        /// Nothing here ties SelUnit to an item of Units. It stays null until something assigns it.
        /// </summary>
        public BuildingUnit SelUnit
        {
            get => (BuildingUnit)GetValue(SelUnitProperty);
            set => SetValue(SelUnitProperty, value);
        }

        /// <summary>
        /// Starts with an empty path and an empty unit collection, so code and bindings can add
        /// units without a null check.
        /// </summary>
        public BuildingModel()
        {
            FilePath = "";
            Units = new ObservableCollection<BuildingUnit>();
        }
    }
}
