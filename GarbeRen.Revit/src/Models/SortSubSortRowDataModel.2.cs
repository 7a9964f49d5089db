/*
 * A WPF row model that keeps a sheet's sort, subsort, sheet name and initial sheet number as
 * dependency properties. It also holds the lists of sorts and subsorts that can be chosen. The
 * string getters convert the stored value with the Visual Basic Conversions.ToString.
 * InitialSheetNumber is normalized through DetailSettingTools.DefaultSheetNumber when it is set
 * through its property. CopyTo moves one row's values to another row, and the two rows share the
 * same collection objects.
 */
using System.Collections.ObjectModel;
using System.Windows;
using GarbeRen.Common;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class SortSubSortRowDataModel : DependencyObject
{
    public static readonly DependencyProperty SortProperty =
        DependencyProperty.Register(nameof(Sort), typeof(string), typeof(SortSubSortRowDataModel));

    public static readonly DependencyProperty SubSortProperty =
        DependencyProperty.Register(nameof(SubSort), typeof(string), typeof(SortSubSortRowDataModel));

    public static readonly DependencyProperty SheetNameProperty =
        DependencyProperty.Register(nameof(SheetName), typeof(string), typeof(SortSubSortRowDataModel));

    public static readonly DependencyProperty InitialSheetNumberProperty =
        DependencyProperty.Register(nameof(InitialSheetNumber), typeof(string), typeof(SortSubSortRowDataModel));

    public static readonly DependencyProperty SortsProperty =
        DependencyProperty.Register(nameof(Sorts), typeof(ObservableCollection<string>), typeof(SortSubSortRowDataModel));

    /// <summary>
    /// The choice lists are dependency properties too, so a row can be given a different list
    /// later.
    /// </summary>
    public static readonly DependencyProperty SubsortsProperty =
        DependencyProperty.Register(nameof(Subsorts), typeof(ObservableCollection<string>), typeof(SortSubSortRowDataModel));

    public string Sort
    {
        get => Conversions.ToString(GetValue(SortProperty));
        set => SetValue(SortProperty, value);
    }

    public string SubSort
    {
        get => Conversions.ToString(GetValue(SubSortProperty));
        set => SetValue(SubSortProperty, value);
    }

    public string SheetName
    {
        get => Conversions.ToString(GetValue(SheetNameProperty));
        set => SetValue(SheetNameProperty, value);
    }

    public string InitialSheetNumber
    {
        get => Conversions.ToString(GetValue(InitialSheetNumberProperty));
        set
        {
            var val = value;
            // Null or empty values are stored unchanged; other values are first passed through
            // DefaultSheetNumber. WPF bindings call SetValue directly, so values set by a binding
            // skip this step.
            if (!string.IsNullOrEmpty(value)) val = DetailSettingTools.DefaultSheetNumber(value);
            SetValue(InitialSheetNumberProperty, val);
        }
    }

    public ObservableCollection<string> Sorts
    {
        get => (ObservableCollection<string>)GetValue(SortsProperty);
        set => SetValue(SortsProperty, value);
    }

    public ObservableCollection<string> Subsorts
    {
        get => (ObservableCollection<string>)GetValue(SubsortsProperty);
        set => SetValue(SubsortsProperty, value);
    }

    public void CopyTo(SortSubSortRowDataModel instance)
    {
        Logger.LogDebug($"{nameof(SortSubSortRowDataModel)}.{nameof(CopyTo)}");
        instance.SheetName = SheetName;
        // The value goes through the normalizing setter again on the target row.
        instance.InitialSheetNumber = InitialSheetNumber;
        instance.Sort = Sort;
        instance.SubSort = SubSort;
        // Only references are copied, so both rows share the same collections and changes to one
        // list show in both.
        instance.Sorts = Sorts;
        instance.Subsorts = Subsorts;
    }

    /// <summary>
    /// Starts with empty strings and its own empty collections, so the getters and lists are never
    /// null on a new row.
    /// </summary>
    public SortSubSortRowDataModel()
    {
        Sort = "";
        SubSort = "";
        SheetName = "";
        InitialSheetNumber = "";
        Sorts = new ObservableCollection<string>();
        Subsorts = new ObservableCollection<string>();
    }

    /// <summary>
    /// Uses the caller's collections directly, so every row built from the same lists shares them.
    /// </summary>
    public SortSubSortRowDataModel(ObservableCollection<string> _sheetSorts, ObservableCollection<string> _sheetSubsorts)
    {
        Sort = "";
        SubSort = "";
        SheetName = "";
        InitialSheetNumber = "";
        Sorts = _sheetSorts;
        Subsorts = _sheetSubsorts;
    }
}
