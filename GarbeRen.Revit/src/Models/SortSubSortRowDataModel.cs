/*
 * Provides one bindable row of sheet sort settings as a WPF DependencyObject, so every value is a
 * registered dependency property. A non-empty InitialSheetNumber set through the property is
 * normalized by DetailSettingTools.DefaultSheetNumber before it is stored. CopyTo moves a row's
 * values onto another row and shares the option collections with it rather than copying them.
 */
using System.Collections.ObjectModel;
using System.Windows;
using GarbeRen.Common;
using GarbeRen.Revit.Services.RevitApi.Srf;

namespace GarbeRen.Revit.Models;

public class SortSubSortRowDataModel : DependencyObject
{
    /// <summary>
    /// Registered without metadata, so the default is null until a constructor sets it.
    /// </summary>
    public static readonly DependencyProperty SortProperty =
        DependencyProperty.Register(nameof(Sort), typeof(string), typeof(SortSubSortRowDataModel));

    public string Sort
    {
        get { return (string)GetValue(SortProperty); }
        set { SetValue(SortProperty, value); }
    }

    public static readonly DependencyProperty SubSortProperty =
        DependencyProperty.Register(nameof(SubSort), typeof(string), typeof(SortSubSortRowDataModel));

    public string SubSort
    {
        get { return (string)GetValue(SubSortProperty); }
        set { SetValue(SubSortProperty, value); }
    }

    public static readonly DependencyProperty SheetNameProperty =
        DependencyProperty.Register(nameof(SheetName), typeof(string), typeof(SortSubSortRowDataModel));

    public string SheetName
    {
        get { return (string)GetValue(SheetNameProperty); }
        set { SetValue(SheetNameProperty, value); }
    }

    public static readonly DependencyProperty InitialSheetNumberProperty =
        DependencyProperty.Register(
            nameof(InitialSheetNumber),
            typeof(string),
            typeof(SortSubSortRowDataModel));

    public string InitialSheetNumber
    {
        get { return (string)GetValue(InitialSheetNumberProperty); }
        set
        {
            var tmpValue = value;
            // Null and empty values are stored unchanged. WPF bindings write through SetValue
            // directly, so a value set by a binding skips this normalization.
            if (!string.IsNullOrEmpty(value)) tmpValue = DetailSettingTools.DefaultSheetNumber(value);
            SetValue(InitialSheetNumberProperty, tmpValue);
        }
    }

    public static readonly DependencyProperty SortsProperty =
        DependencyProperty.Register(
            nameof(Sorts),
            typeof(ObservableCollection<string>),
            typeof(SortSubSortRowDataModel));

    public ObservableCollection<string> Sorts
    {
        get { return (ObservableCollection<string>)GetValue(SortsProperty); }
        set { SetValue(SortsProperty, value); }
    }

    public static readonly DependencyProperty SubsortsProperty =
        DependencyProperty.Register(
            nameof(Subsorts),
            typeof(ObservableCollection<string>),
            typeof(SortSubSortRowDataModel));

    public ObservableCollection<string> Subsorts
    {
        get { return (ObservableCollection<string>)GetValue(SubsortsProperty); }
        set { SetValue(SubsortsProperty, value); }
    }

    public void CopyTo(SortSubSortRowDataModel instance)
    {
        Logger.LogDebug($"{nameof(SortSubSortRowDataModel)}.{nameof(CopyTo)}");
        instance.SheetName = SheetName;
        // The value passes through the target's setter, so DefaultSheetNumber is applied again to
        // a value that is already normalized.
        instance.InitialSheetNumber = InitialSheetNumber;
        instance.Sort = Sort;
        instance.SubSort = SubSort;
        // The target gets the same collection instances, so adding a sort option through either
        // row shows up in both.
        instance.Sorts = Sorts;
        instance.Subsorts = Subsorts;
    }

    public SortSubSortRowDataModel()
    {
        Sort = string.Empty;
        SubSort = string.Empty;
        SheetName = string.Empty;
        InitialSheetNumber = string.Empty;
        // The parameterless form gives each row its own empty option lists.
        Sorts = new ObservableCollection<string>();
        Subsorts = new ObservableCollection<string>();
    }

    public SortSubSortRowDataModel(
        ObservableCollection<string> _sheetSorts,
        ObservableCollection<string> _sheetSubsorts)
    {
        Sort = string.Empty;
        SubSort = string.Empty;
        SheetName = string.Empty;
        InitialSheetNumber = string.Empty;
        // These rows share the caller's collections, so every row built from the same lists sees
        // the same options.
        Sorts = _sheetSorts;
        Subsorts = _sheetSubsorts;
    }
}
