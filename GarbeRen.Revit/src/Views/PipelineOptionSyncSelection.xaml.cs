/*
 * A WPF dialog that lists pipeline structural options so the user can choose which to import, give
 * new ones an abbreviation and option groups, and confirm or cancel. The constructor wraps each
 * incoming SharedStructuralHouseOption in a PipelineOptionModel, sorted by option name. Each model
 * goes into a master list and into a filtered list that the grid shows. ApplySearchCriteria always
 * rebuilds the filtered list from the master list, then removes rows by the four Show checkboxes
 * and by the optional text search. The check commands and the row checkbox keep IsChecked and
 * CanUpdateGroup consistent. OK is enabled only while no shown row has an abbreviation error, and
 * it closes with a true result only when no abbreviation is duplicated.
 */
#pragma warning disable
#define Trace
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using PCON.Pipeline.SharedLib;
using PCON.Revit.PipelineAPI;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Markup;

namespace GarbeRen.Revit.Views;

/// <summary>
/// The window is its own DataContext, so the XAML binds to the dependency properties below. The two
/// connector interfaces let the loaded markup hand back named elements (Connect) and handlers
/// declared inside styles or row templates (IStyleConnector.Connect).
/// </summary>
[DesignerGenerated]
public class PipelineOptionSyncSelection : System.Windows.Window, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
{
    /// <summary>
    /// Plain field, not a dependency property, so binding to it gets no change notification. It
    /// decides where HasAbbreviationError puts an abbreviation error: into ErrorMessage when this
    /// is null or empty, and into AbbreviationErrorMessage otherwise.
    /// </summary>
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _Bk_ErrorMessage;
    public string Bk_ErrorMessage
    {
        get
        {
            return _Bk_ErrorMessage;
        }

        set
        {
            _Bk_ErrorMessage = value;
        }
    }

    /// <summary>
    /// Dependency properties in this class are registered with null metadata, so none has a change
    /// callback. Changing one of them never refilters the grid by itself; only the handlers and
    /// commands that call ApplySearchCriteria do.
    /// </summary>
    public static readonly System.Windows.DependencyProperty LspecFileProperty = System.Windows.DependencyProperty.Register("LspecFile", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// Path of the file used to add and reload option groups; the constructor also copies it onto
    /// every row model.
    /// </summary>
    public string LspecFile
    {
        get
        {
            return Conversions.ToString(GetValue(LspecFileProperty));
        }

        set
        {
            SetValue(LspecFileProperty, value);
        }
    }

    /// <summary>
    /// Holds the first shown row's abbreviation error, but only while Bk_ErrorMessage is non-empty;
    /// otherwise HasAbbreviationError moves the text into ErrorMessage and leaves this empty.
    /// </summary>
    public static readonly System.Windows.DependencyProperty AbbreviationErrorMessageProperty = System.Windows.DependencyProperty.Register("AbbreviationErrorMessage", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public string AbbreviationErrorMessage
    {
        get
        {
            return Conversions.ToString(GetValue(AbbreviationErrorMessageProperty));
        }

        set
        {
            SetValue(AbbreviationErrorMessageProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty ErrorMessageProperty = System.Windows.DependencyProperty.Register("ErrorMessage", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// Starts as "" and is cleared on each HasAbbreviationError call when Bk_ErrorMessage is null
    /// or empty.
    /// </summary>
    public string ErrorMessage
    {
        get
        {
            return Conversions.ToString(GetValue(ErrorMessageProperty));
        }

        set
        {
            SetValue(ErrorMessageProperty, value);
        }
    }

    /// <summary>
    /// Master list holding every row built by the constructor. Filtering never removes from it, and
    /// CheckAll, UncheckAll and RefreshGarbeRenOptionGroup change all of its rows, hidden ones
    /// included.
    /// </summary>
    public static readonly System.Windows.DependencyProperty PipelineOptModelsProperty = System.Windows.DependencyProperty.Register("PipelineOptModels", typeof(System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel> PipelineOptModels
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>)GetValue(PipelineOptModelsProperty);
        }

        set
        {
            SetValue(PipelineOptModelsProperty, value);
        }
    }

    /// <summary>
    /// Rows currently shown in the grid. It holds the same model instances as PipelineOptModels, so
    /// an edit made in the grid changes the master row too. ResetFilteredOptionList replaces the
    /// whole collection instead of clearing it.
    /// </summary>
    public static readonly System.Windows.DependencyProperty FilteredPipelineOptModelsProperty = System.Windows.DependencyProperty.Register("FilteredPipelineOptModels", typeof(System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel> FilteredPipelineOptModels
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>)GetValue(FilteredPipelineOptModelsProperty);
        }

        set
        {
            SetValue(FilteredPipelineOptModelsProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty PipelineHouseNameProperty = System.Windows.DependencyProperty.Register("PipelineHouseName", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public string PipelineHouseName
    {
        get
        {
            return Conversions.ToString(GetValue(PipelineHouseNameProperty));
        }

        set
        {
            SetValue(PipelineHouseNameProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty PipelineHouseNumberProperty = System.Windows.DependencyProperty.Register("PipelineHouseNumber", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public string PipelineHouseNumber
    {
        get
        {
            return Conversions.ToString(GetValue(PipelineHouseNumberProperty));
        }

        set
        {
            SetValue(PipelineHouseNumberProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty OptGroupsProperty = System.Windows.DependencyProperty.Register("OptGroups", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptGroup>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// Starts empty; filled from LspecFile only after the define-group command runs, and
    /// RefreshGarbeRenOptionGroup compares each row's groups against it.
    /// </summary>
    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptGroup> OptGroups
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptGroup>)GetValue(OptGroupsProperty);
        }

        set
        {
            SetValue(OptGroupsProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty ExistingOptSelsProperty = System.Windows.DependencyProperty.Register("ExistingOptSels", typeof(System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSel>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSel> ExistingOptSels
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSel>)GetValue(ExistingOptSelsProperty);
        }

        set
        {
            SetValue(ExistingOptSelsProperty, value);
        }
    }

    /// <summary>
    /// When false, ApplySearchCriteria drops rows whose IsExisting is true. The constructor sets it
    /// to true.
    /// </summary>
    public static readonly System.Windows.DependencyProperty ShowExistingIsCheckedProperty = System.Windows.DependencyProperty.Register("ShowExistingIsChecked", typeof(bool), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public bool ShowExistingIsChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowExistingIsCheckedProperty));
        }

        set
        {
            SetValue(ShowExistingIsCheckedProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty ShowGlobalIsCheckedProperty = System.Windows.DependencyProperty.Register("ShowGlobalIsChecked", typeof(bool), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// When false, rows whose pipeline option is global are dropped. It starts false, so global
    /// options are hidden at first.
    /// </summary>
    public bool ShowGlobalIsChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowGlobalIsCheckedProperty));
        }

        set
        {
            SetValue(ShowGlobalIsCheckedProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty ShowElevationIsCheckedProperty = System.Windows.DependencyProperty.Register("ShowElevationIsChecked", typeof(bool), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// When false, rows flagged as elevation options are dropped. It starts true.
    /// </summary>
    public bool ShowElevationIsChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowElevationIsCheckedProperty));
        }

        set
        {
            SetValue(ShowElevationIsCheckedProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty ShowAllowMultipleIsCheckedProperty = System.Windows.DependencyProperty.Register("ShowAllowMultipleIsChecked", typeof(bool), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// When false, rows whose option allows multiples are dropped. It starts false, so such options
    /// are hidden at first.
    /// </summary>
    public bool ShowAllowMultipleIsChecked
    {
        get
        {
            return Conversions.ToBoolean(GetValue(ShowAllowMultipleIsCheckedProperty));
        }

        set
        {
            SetValue(ShowAllowMultipleIsCheckedProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty SearchFieldsProperty = System.Windows.DependencyProperty.Register("SearchFields", typeof(System.Collections.ObjectModel.ObservableCollection<SearchField>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// The FieldName of each entry must match one of the literal field names in ApplySearchCriteria
    /// exactly, with case. A field with any other name leaves the match list empty, so a non-blank
    /// search then removes every row.
    /// </summary>
    public System.Collections.ObjectModel.ObservableCollection<SearchField> SearchFields
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<SearchField>)GetValue(SearchFieldsProperty);
        }

        set
        {
            SetValue(SearchFieldsProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty SelSearchFieldProperty = System.Windows.DependencyProperty.Register("SelSearchField", typeof(SearchField), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// ApplySearchCriteria reads this without a null check whenever SearchValue is not blank.
    /// </summary>
    public SearchField SelSearchField
    {
        get
        {
            return (SearchField)GetValue(SelSearchFieldProperty);
        }

        set
        {
            SetValue(SelSearchFieldProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty SearchOperatorsProperty = System.Windows.DependencyProperty.Register("SearchOperators", typeof(System.Collections.ObjectModel.ObservableCollection<EnumModel>), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// Built from the PCON.Revit.SearchOperator enum, with Value set to the member's integer.
    /// ApplySearchCriteria handles only Values 1 to 4; any other Value leaves the match list empty,
    /// and a non-blank search then hides every row.
    /// </summary>
    public System.Collections.ObjectModel.ObservableCollection<EnumModel> SearchOperators
    {
        get
        {
            return (System.Collections.ObjectModel.ObservableCollection<EnumModel>)GetValue(SearchOperatorsProperty);
        }

        set
        {
            SetValue(SearchOperatorsProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty SelSearchOperatorProperty = System.Windows.DependencyProperty.Register("SelSearchOperator", typeof(EnumModel), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    public EnumModel SelSearchOperator
    {
        get
        {
            return (EnumModel)GetValue(SelSearchOperatorProperty);
        }

        set
        {
            SetValue(SelSearchOperatorProperty, value);
        }
    }

    public static readonly System.Windows.DependencyProperty SearchValueProperty = System.Windows.DependencyProperty.Register("SearchValue", typeof(string), typeof(GarbeRen.Revit.Views.PipelineOptionSyncSelection), null);
    /// <summary>
    /// Null, empty or whitespace-only skips the text filter, so only the four Show flags apply.
    /// </summary>
    public string SearchValue
    {
        get
        {
            return Conversions.ToString(GetValue(SearchValueProperty));
        }

        set
        {
            SetValue(SearchValueProperty, value);
        }
    }

    /// <summary>
    /// Starts from the full master list every time, so filters never stack across calls. Rows are
    /// removed in this order: the four flag passes, then the text search.
    /// </summary>
    private void ApplySearchCriteria()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "ApplySearchCriteria"));
        // Also writes checked states from the current filtered rows back to the master list before
        // they are discarded.
        ResetFilteredOptionList();
        int i;
        if (!ShowExistingIsChecked)
        {
            // Walks from the last index down so that Remove only shifts items already visited.
            // With rows [A, B, C], where B is existing, i=2 keeps C, i=1 removes B, and i=0 still
            // reads A correctly.
            for (i = checked(FilteredPipelineOptModels.Count - 1); i >= 0; i = checked(i + -1))
            {
                if (FilteredPipelineOptModels[i].IsExisting)
                    FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i]);
            }
        }

        int i1;
        if (!ShowGlobalIsChecked)
        {
            // Same backward removal, testing the pipeline option's IsGlobalOption flag.
            for (i1 = checked(FilteredPipelineOptModels.Count - 1); i1 >= 0; i1 = checked(i1 + -1))
            {
                if (FilteredPipelineOptModels[i1].PipelineStructuralOptionModel.PipelineOpt.IsGlobalOption)
                    FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i1]);
            }
        }

        int i2;
        if (!ShowAllowMultipleIsChecked)
        {
            // Same backward removal, testing AllowMultiples.
            for (i2 = checked(FilteredPipelineOptModels.Count - 1); i2 >= 0; i2 = checked(i2 + -1))
            {
                if (FilteredPipelineOptModels[i2].PipelineStructuralOptionModel.PipelineOpt.AllowMultiples)
                    FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i2]);
            }
        }

        int i3;
        if (!ShowElevationIsChecked)
        {
            // Same backward removal, testing the Elevation flag.
            for (i3 = checked(FilteredPipelineOptModels.Count - 1); i3 >= 0; i3 = checked(i3 + -1))
            {
                if (FilteredPipelineOptModels[i3].PipelineStructuralOptionModel.PipelineOpt.Elevation)
                    FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i3]);
            }
        }

        System.Collections.Generic.List<PipelineOptionModel> opts;
        if (!string.IsNullOrWhiteSpace(SearchValue))
        {
            // opts collects the rows that satisfy the search. It stays empty when no field name or
            // operator value matches a branch below.
            opts = new System.Collections.Generic.List<PipelineOptionModel>();
            // CompareString with false is a binary, case-sensitive comparison, so the field name
            // must match the literal exactly.
            if (Operators.CompareString(SelSearchField.FieldName, "Option Name", false) == 0)
            {
                // Values 1 to 4 select contains, does-not-contain, equals and not-equals; both
                // sides are lowered first, so all four ignore case. Contains example: search "gar"
                // matches name "Garage Left" because "garage left" contains "gar".
                if (SelSearchOperator.Value == 1)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => fpom.PipelineStructuralOptionModel.Name.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 2)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => !fpom.PipelineStructuralOptionModel.Name.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 3)
                {
                    // Equality is on the whole lowered string: search "garage" matches "Garage"
                    // but not "Garage Left".
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.Name.ToLower(), SearchValue.ToLower(), false) == 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 4)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.Name.ToLower(), SearchValue.ToLower(), false) != 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
            }
            else if (Operators.CompareString(SelSearchField.FieldName, "Description", false) == 0)
            {
                if (SelSearchOperator.Value == 1)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 2)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 3)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower(), SearchValue.ToLower(), false) == 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 4)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.Description.ToLower(), SearchValue.ToLower(), false) != 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
            }
            else if (Operators.CompareString(SelSearchField.FieldName, "Option Group", false) == 0)
            {
                if (SelSearchOperator.Value == 1)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 2)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 3)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower(), SearchValue.ToLower(), false) == 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 4)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.GroupName.ToLower(), SearchValue.ToLower(), false) != 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
            }
            else if (Operators.CompareString(SelSearchField.FieldName, "Option Type", false) == 0)
            {
                if (SelSearchOperator.Value == 1)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 2)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 3)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower(), SearchValue.ToLower(), false) == 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 4)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.OptionTypeName.ToLower(), SearchValue.ToLower(), false) != 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
            }
            else if (Operators.CompareString(SelSearchField.FieldName, "Sales Description", false) == 0)
            {
                if (SelSearchOperator.Value == 1)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 2)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => !fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower().Contains(SearchValue.ToLower()));
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 3)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower(), SearchValue.ToLower(), false) == 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
                else if (SelSearchOperator.Value == 4)
                {
                    System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered3 = System.Linq.Enumerable.Where(FilteredPipelineOptModels, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.PipelineOpt.Salesdescription.ToLower(), SearchValue.ToLower(), false) != 0);
                    opts = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(filtered3, fpom => fpom));
                }
            }

            // Keeps a shown row only if some matching row has the same Name, compared with case.
            // Because matching is by name, a row that fails the search still stays when another
            // row with an identical name matched.
            int i5, loopTo = checked(FilteredPipelineOptModels.Count - 1);
            for (i5 = loopTo; i5 >= 0; i5 = checked(i5 + -1))
            {
                // Captures i5 in the lambda, but Count forces evaluation inside the same
                // iteration, so each test uses the current index.
                System.Collections.Generic.IEnumerable<PipelineOptionModel> filtered = System.Linq.Enumerable.Where(opts, fpom => Operators.CompareString(fpom.PipelineStructuralOptionModel.Name, FilteredPipelineOptModels[i5].PipelineStructuralOptionModel.Name, false) == 0);
                System.Collections.Generic.IEnumerable<PipelineOptionModel> result = System.Linq.Enumerable.Select(filtered, fpom => fpom);
                if (System.Linq.Enumerable.Count(result) == 0)
                    FilteredPipelineOptModels.Remove(FilteredPipelineOptModels[i5]);
            }
        }
    }

    /// <summary>
    /// Only blanks the text; the four Show flags and the chosen field and operator remain, and the
    /// filter is applied again at once.
    /// </summary>
    private void ClearSearchCriteria()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "ClearSearchCriteria"));
        SearchValue = "";
        ApplySearchCriteria();
    }

    /// <summary>
    /// Rebuilds the shown list from the master list. It first copies checked states back, because
    /// the old collection is dropped afterwards.
    /// </summary>
    private void ResetFilteredOptionList()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "ResetFilteredOptionList"));
        foreach (var poModel in FilteredPipelineOptModels)
        {
            // Only rows that are checked are copied back. An unchecked filtered row writes
            // nothing, and every master row with the same Name receives the value.
            if (poModel.PipelineStructuralOptionModel.IsChecked)
            {
                foreach (var pipelineOptModel in PipelineOptModels)
                {
                    if (Operators.CompareString(pipelineOptModel.PipelineStructuralOptionModel.Name, poModel.PipelineStructuralOptionModel.Name, false) == 0)
                        pipelineOptModel.PipelineStructuralOptionModel.IsChecked = poModel.PipelineStructuralOptionModel.IsChecked;
                }
            }
        }

        // A new instance is assigned through the dependency property, so bindings get the new
        // collection. The rows added are the master instances, in master (name-sorted) order.
        FilteredPipelineOptModels = new ObservableCollection<PipelineOptionModel>();
        foreach (var pipelineOptModel in PipelineOptModels)
            FilteredPipelineOptModels.Add(pipelineOptModel);
    }

    /// <summary>
    /// Connect wires all four Show checkboxes to this handler for both Checked and Unchecked. It
    /// ignores which box fired and reruns the whole filter.
    /// </summary>
    private void ShowExisting_Checked(object sender, System.Windows.RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "ShowExisting_Checked"));
        ApplySearchCriteria();
    }

    /// <summary>
    /// Wired to the row import checkbox through the style connector. It acts on the grid's
    /// SelectedItem, not on sender, and does nothing when no row is selected.
    /// </summary>
    private void Import_Checked(object sender, System.Windows.RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "Import_Checked"));
        var selOpt = (PipelineOptionModel)dgPipelineOptions.SelectedItem;
        if (selOpt is not null)
        {
            // Must run before CanUpdateGroup is recomputed, because it needs the old value to know
            // the row was editable. Unticking an editable row clears its abbreviation. If the two
            // steps were swapped, the flag would already be false and the text would stay.
            if (selOpt.CanUpdateGroup && !selOpt.PipelineStructuralOptionModel.IsChecked)
                selOpt.Abbreviation = "";
            // Only a new row that is now checked becomes editable; existing rows and unchecked
            // rows are always locked.
            if (!selOpt.IsExisting && selOpt.PipelineStructuralOptionModel.IsChecked)
                selOpt.CanUpdateGroup = true;
            else
            {
                selOpt.CanUpdateGroup = false;
            }
        }
    }

    /// <summary>
    /// Runs from OkCommand_CanExecute, which WPF may call often. Each call resets the messages and
    /// scans only the shown rows, so an error on a row hidden by filters does not block OK.
    /// </summary>
    private bool HasAbbreviationError(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "HasAbbreviationError"));
        var result = false;
        AbbreviationErrorMessage = "";
        // The error text is cleared only when Bk_ErrorMessage is null or empty, so a non-empty
        // Bk_ErrorMessage keeps whatever ErrorMessage already holds.
        if (Bk_ErrorMessage is null || Operators.CompareString(Bk_ErrorMessage, "", false) == 0)
            ErrorMessage = "";
        foreach (var fpopt in FilteredPipelineOptModels)
        {
            if (fpopt.AbbreviationError)
            {
                // Example: a row reports "X" and Bk_ErrorMessage is "". ErrorMessage becomes "X"
                // and AbbreviationErrorMessage returns to "". With Bk_ErrorMessage non-empty,
                // AbbreviationErrorMessage stays "X" and ErrorMessage is untouched.
                AbbreviationErrorMessage = fpopt.AbbreviationErrorMessage;
                result = true;
                if (Bk_ErrorMessage is null || Operators.CompareString(Bk_ErrorMessage, "", false) == 0)
                {
                    ErrorMessage = AbbreviationErrorMessage;
                    AbbreviationErrorMessage = "";
                }

                // Stops at the first row with an error, so only one message is reported.
                break;
            }
        }

        return result;
    }

    /// <summary>
    /// Hooked to MouseLeftButtonUp through a style setter. After a click it checks the current
    /// cell; if that cell is in the abbreviation column of a row that cannot update its group, the
    /// current cell moves to a read-only column of the same row.
    /// </summary>
    private void MoveFocusAbbreviation(object sender, System.Windows.RoutedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "MoveFocusAbbreviation"));
        // The header is compared as an object with binary text compare, so the header text must
        // match exactly. The guards cover an empty grid, no columns and no selection.
        if (dgPipelineOptions.Items.Count > 0 && dgPipelineOptions.Columns.Count > 0 && dgPipelineOptions.SelectedIndex > -1 && Conversions.ToBoolean(Operators.ConditionalCompareObjectEqual(dgPipelineOptions.CurrentCell.Column.Header, "GarbeRen Option Abbreviation", false)))
        {
            if (!((PipelineOptionModel)dgPipelineOptions.SelectedItem).CanUpdateGroup)
            {
                // Moves to the first read-only column in column order. If no column is read-only,
                // the current cell stays where it is.
                foreach (var dataGridColumn in dgPipelineOptions.Columns)
                {
                    if (dataGridColumn.IsReadOnly)
                    {
                        dgPipelineOptions.CurrentCell = new System.Windows.Controls.DataGridCellInfo(RuntimeHelpers.GetObjectValue(dgPipelineOptions.Items[dgPipelineOptions.SelectedIndex]), dataGridColumn);
                        break;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Each read builds a new RelayCommand wrapping the two methods below; the other command
    /// properties work the same way.
    /// </summary>
    public System.Windows.Input.ICommand OkCommand
    {
        get
        {
            return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        }
    }

    /// <summary>
    /// Returns false while any shown row has an abbreviation error. As a side effect, it refreshes
    /// both error message properties.
    /// </summary>
    private bool OkCommand_CanExecute(object obj)
    {
        if (HasAbbreviationError(RuntimeHelpers.GetObjectValue(obj)))
            return false;
        return true;
    }

    /// <summary>
    /// Checks the shown rows for repeated abbreviations, ignoring case. It closes with a true
    /// DialogResult only when none repeat.
    /// </summary>
    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "OkCommand_Execute"));
        // Whitespace-only abbreviations are skipped, but the others are kept untrimmed. So "AB "
        // and "AB" count as different, while "ab" and "AB" count as the same.
        var noAbbList = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(System.Linq.Enumerable.Where(FilteredPipelineOptModels, item => Operators.CompareString(Strings.Trim(item.Abbreviation), "", false) != 0), item => item.Abbreviation));
        var duplicateList = new System.Collections.Generic.List<string>();
        var dup = false;
        foreach (var withblock in noAbbList)
        {
            // The list stores upper-cased values. Example: "aB" adds "AB", then "Ab" upper-cases
            // to "AB", is found and is reported. The message names the second spelling, and the
            // loop stops at the first duplicate.
            if (duplicateList.Contains(withblock.ToUpper()) || duplicateList.Contains(withblock.ToLower()))
            {
                dup = true;
                System.Windows.MessageBox.Show("Abbreviation '" + withblock + "' is duplicated.", "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                break;
            }

            duplicateList.Add(withblock.ToUpper());
        }

        if (dup)
            return;
        // Setting DialogResult is valid only on a window opened with ShowDialog. It makes
        // ShowDialog return true.
        DialogResult = true;
        Close();
    }

    /// <summary>
    /// "Cancel" command
    /// </summary>
    public System.Windows.Input.ICommand CancelCommand
    {
        get
        {
            return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        }
    }

    /// <summary>
    /// Always enabled; cancelling needs no validation.
    /// </summary>
    private bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Returns false to the ShowDialog caller. Checks and abbreviations on the models are not
    /// reset.
    /// </summary>
    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "CancelCommand_Execute"));
        DialogResult = false;
        Close();
    }

    /// <summary>
    /// "Search" command
    /// </summary>
    public System.Windows.Input.ICommand SearchCommand
    {
        get
        {
            return new RelayCommand(SearchCommand_Execute, SearchCommand_CanExecute);
        }
    }

    private bool SearchCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Reapplies the current field, operator, value and Show flags, starting again from the master
    /// list.
    /// </summary>
    private void SearchCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "SearchCommand_Execute"));
        ApplySearchCriteria();
    }

    /// <summary>
    /// "Clear Search" command
    /// </summary>
    public System.Windows.Input.ICommand ClearSearchCommand
    {
        get
        {
            return new RelayCommand(ClearSearchCommand_Execute, ClearSearchCommand_CanExecute);
        }
    }

    private bool ClearSearchCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Clears only the search text; see ClearSearchCriteria.
    /// </summary>
    private void ClearSearchCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "ClearSearchCommand_Execute"));
        ClearSearchCriteria();
    }

    /// <summary>
    /// "Check All" command
    /// </summary>
    public System.Windows.Input.ICommand CheckAllCommand
    {
        get
        {
            return new RelayCommand(CheckAllCommand_Execute, CheckAllCommand_CanExecute);
        }
    }

    private bool CheckAllCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Runs over the master list, so rows hidden by filters are checked too. Existing rows are
    /// checked but stay locked for group and abbreviation edits.
    /// </summary>
    private void CheckAllCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "CheckAllCommand_Execute"));
        foreach (var poModel in PipelineOptModels)
        {
            poModel.PipelineStructuralOptionModel.IsChecked = true;
            if (!poModel.IsExisting)
                poModel.CanUpdateGroup = true;
        }
    }

    public System.Windows.Input.ICommand UncheckAllCommand
    {
        get
        {
            return new RelayCommand(UncheckAllCommand_Execute, UncheckAllCommand_CanExecute);
        }
    }

    private bool UncheckAllCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Unlike unticking a single row in Import_Checked, this leaves any Abbreviation text as it is;
    /// it only clears the check and the edit flag.
    /// </summary>
    private void UncheckAllCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "UncheckAllCommand_Execute"));
        foreach (var poModel in PipelineOptModels)
        {
            poModel.PipelineStructuralOptionModel.IsChecked = false;
            poModel.CanUpdateGroup = false;
        }
    }

    public System.Windows.Input.ICommand CheckSelectedCommand
    {
        get
        {
            return new RelayCommand(CheckSelectedCommand_Execute, CheckSelectedCommand_CanExecute);
        }
    }

    private bool CheckSelectedCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Uses the grid's selected rows, so only shown rows can be affected. The foreach casts each
    /// item to PipelineOptionModel.
    /// </summary>
    private void CheckSelectedCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "CheckSelectedCommand_Execute"));
        foreach (PipelineOptionModel poModel in dgPipelineOptions.SelectedItems)
        {
            poModel.PipelineStructuralOptionModel.IsChecked = true;
            if (!poModel.IsExisting)
                poModel.CanUpdateGroup = true;
        }
    }

    public System.Windows.Input.ICommand UncheckSelectedCommand
    {
        get
        {
            return new RelayCommand(UncheckSelectedCommand_Execute, UncheckSelectedCommand_CanExecute);
        }
    }

    private bool UncheckSelectedCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// Like UncheckAll, this clears IsChecked and CanUpdateGroup but keeps the abbreviation.
    /// </summary>
    private void UncheckSelectedCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "UncheckSelectedCommand_Execute"));
        foreach (PipelineOptionModel poModel in dgPipelineOptions.SelectedItems)
        {
            poModel.PipelineStructuralOptionModel.IsChecked = false;
            poModel.CanUpdateGroup = false;
        }
    }

    public System.Windows.Input.ICommand DefineGarbeRenOptionGroupCommand
    {
        get
        {
            return new RelayCommand(DefineGarbeRenOptionGroupCommand_Execute, DefineGarbeRenOptionGroupCommand_CanExecute);
        }
    }

    private bool DefineGarbeRenOptionGroupCommand_CanExecute(object obj)
    {
        return true;
    }

    /// <summary>
    /// The order matters: the group is added to the file, OptGroups is reloaded from that file, and
    /// only then are rows compared against the new list.
    /// </summary>
    private void DefineGarbeRenOptionGroupCommand_Execute(object obj)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "DefineGarbeRenOptionGroupCommand_Execute"));
        GarbeRen.Common.EditOptionTools.AddOptGroup(LspecFile, true);
        // Replaces the OptGroups collection with a fresh one read from LspecFile.
        OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(LspecFile, (System.Collections.Generic.List<GarbeRen.Common.Models.OptSel>)null, (System.Xml.Linq.XDocument)null, true);
        RefreshGarbeRenOptionGroup();
    }

    /// <summary>
    /// Adds a group to a row only when exactly one group in OptGroups is missing from that row's
    /// list. With none missing, or with two or more missing, the row is left unchanged. Rows
    /// hidden by filters are updated too.
    /// </summary>
    private void RefreshGarbeRenOptionGroup()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "PipelineOptionSyncSelection", "RefreshGarbeRenOptionGroup"));
        foreach (var fpOptModel in PipelineOptModels)
        {
            var optGroupNames = EnumerableExtensions.ToList(System.Linq.Enumerable.Select(fpOptModel.OptionGroups, item => item.Name));
            var filtered = System.Linq.Enumerable.Where(OptGroups, optGroup => !optGroupNames.Contains(optGroup.Name));
            var newOptGroup = System.Linq.Enumerable.Select(filtered, optGroup => optGroup);
            // Groups are compared by Name with case. The instance added is the same OptGroup
            // object held in OptGroups. Example: OptGroups has A, B and C, and a row has A and B,
            // so only C is missing and C is added.
            if (newOptGroup is not null && EnumerableExtensions.ToList(newOptGroup).Count == 1)
                fpOptModel.OptionGroups.Add(EnumerableExtensions.ToList(newOptGroup)[0]);
        }
    }

    /// <summary>
    /// InitializeComponent runs first so that dgPipelineOptions and the event handlers are
    /// connected before any data is set. DataContext is set last, after the first filtering.
    /// </summary>
    public PipelineOptionSyncSelection(System.Collections.ObjectModel.ObservableCollection<SharedStructuralHouseOption> pipelineOpts, string lspecFile)
    {
        InitializeComponent();
        LspecFile = lspecFile;
        PipelineOptModels = new System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>();
        FilteredPipelineOptModels = new System.Collections.ObjectModel.ObservableCollection<PipelineOptionModel>();
        OptGroups = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptGroup>();
        ExistingOptSels = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptSel>();
        // These defaults hide global and allow-multiples options when the dialog first opens.
        ShowExistingIsChecked = true;
        ShowGlobalIsChecked = false;
        ShowElevationIsChecked = true;
        ShowAllowMultipleIsChecked = false;
        ErrorMessage = "";
        SearchValue = "";
        SearchFields = new System.Collections.ObjectModel.ObservableCollection<SearchField>();
        SearchFields.Add(new SearchField("Option Name", "Option Name"));
        SearchFields.Add(new SearchField("Description", "Description"));
        SearchFields.Add(new SearchField("Option Group", "Option Group"));
        SearchFields.Add(new SearchField("Option Type", "Option Type"));
        SearchFields.Add(new SearchField("Sales Description", "Sales Description"));
        SelSearchField = SearchFields[0];
        SearchOperators = new System.Collections.ObjectModel.ObservableCollection<EnumModel>();
        // Adds one entry for each enum member, in the order Enum.GetValues returns them. Members
        // without a case below use their enum name as the label.
        foreach (PCON.Revit.SearchOperator so in System.Enum.GetValues(typeof(PCON.Revit.SearchOperator)))
        {
            var enumModel = new EnumModel();
            enumModel.Value = (int)so;
            switch (so)
            {
                case PCON.Revit.SearchOperator.Contains:
                    {
                        enumModel.Name = "Contains";
                        break;
                    }

                case PCON.Revit.SearchOperator.DoesNotContain:
                    {
                        enumModel.Name = "Does not contain";
                        break;
                    }

                case PCON.Revit.SearchOperator.EqualTo:
                    {
                        enumModel.Name = "Is equal to";
                        break;
                    }

                case PCON.Revit.SearchOperator.NotEqualTo:
                    {
                        enumModel.Name = "Is not equal to";
                        break;
                    }

                default:
                    {
                        enumModel.Name = so.ToString();
                        break;
                    }
            }

            SearchOperators.Add(enumModel);
        }

        // The first operator is the default; SearchOperators must therefore hold at least one
        // item, or the index throws.
        SelSearchOperator = SearchOperators[0];
        // Rows are sorted once here by StructuralOption.Name. Later filtering keeps this order
        // because the shown list is always rebuilt from the master list.
        foreach (SharedStructuralHouseOption pipelineOpt in System.Linq.Enumerable.OrderBy(pipelineOpts, x => x.StructuralOption.Name))
        {
            var pipelineOption = new PipelineStructuralOptionModel();
            pipelineOption.PipelineOpt = pipelineOpt.StructuralOption;
            pipelineOption.Name = pipelineOpt.StructuralOption.Name;
            var pipelineOptionModel = new PipelineOptionModel();
            pipelineOptionModel.PipelineStructuralOptionModel = pipelineOption;
            pipelineOptionModel.IsExisting = false;
            pipelineOptionModel.IsUpdated = false;
            // New rows start unchecked in the edit sense: CanUpdateGroup stays false until the row
            // is checked.
            pipelineOptionModel.CanUpdateGroup = false;
            pipelineOptionModel.LspecFile = lspecFile;
            // The same model instance is added to both lists.
            PipelineOptModels.Add(pipelineOptionModel);
            FilteredPipelineOptModels.Add(pipelineOptionModel);
        }

        // Applies the initial Show defaults, so global and allow-multiples rows are already
        // removed when the grid first binds.
        ApplySearchCriteria();
        DataContext = this;
    }

    /// <summary>
    /// Set by Connect for the markup element with id 5; the handlers and the check-selected
    /// commands read selection and cells from it.
    /// </summary>
    private System.Windows.Controls.DataGrid _dgPipelineOptions;

    internal virtual System.Windows.Controls.DataGrid dgPipelineOptions
    {
        get
        {
            return _dgPipelineOptions;
        }

        // Synchronized makes the setter lock on the window instance while it assigns the field.
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _dgPipelineOptions = value;
        }
    }

    /// <summary>
    /// Set by Connect for id 8; the OK action itself runs through OkCommand.
    /// </summary>
    private System.Windows.Controls.Button _btnOk;

    internal virtual System.Windows.Controls.Button btnOk
    {
        get
        {
            return _btnOk;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _btnOk = value;
        }
    }

    /// <summary>
    /// Set by Connect for id 9; cancelling runs through CancelCommand.
    /// </summary>
    private System.Windows.Controls.Button _btnCancel;

    internal virtual System.Windows.Controls.Button btnCancel
    {
        get
        {
            return _btnCancel;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _btnCancel = value;
        }
    }

    /// <summary>
    /// Guards InitializeComponent so the markup loads only once. Connect also sets it when it
    /// receives an unknown id.
    /// </summary>
    private bool _contentLoaded;

    /// <summary>
    /// Loads the window's XAML resource by relative URI. During that load, Connect and the style
    /// connector are called back for each element that has a name or a handler.
    /// </summary>
    [DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (_contentLoaded)
            return;
        _contentLoaded = true;
        var resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.2.0;component/views/pipelineoptionsyncselection.xaml", System.UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocater);
    }

    /// <summary>
    /// Ids 1 to 4 are the four Show checkboxes, all routed to the same filter handler. Id 5 is the
    /// grid, and 8 and 9 are the buttons. Ids 6 and 7 arrive through the style connector instead.
    /// </summary>
    [DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0"), EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        switch (connectionId)
        {
            case 1:
                {
                    System.Windows.Controls.Primitives.ToggleButton targetBuffer = (System.Windows.Controls.CheckBox)target;
                    targetBuffer.Checked += ShowExisting_Checked;
                    targetBuffer.Unchecked += ShowExisting_Checked;
                    break;
                }

            case 2:
                {
                    System.Windows.Controls.Primitives.ToggleButton targetBuffer = (System.Windows.Controls.CheckBox)target;
                    targetBuffer.Checked += ShowExisting_Checked;
                    targetBuffer.Unchecked += ShowExisting_Checked;
                    break;
                }

            case 3:
                {
                    System.Windows.Controls.Primitives.ToggleButton targetBuffer = (System.Windows.Controls.CheckBox)target;
                    targetBuffer.Checked += ShowExisting_Checked;
                    targetBuffer.Unchecked += ShowExisting_Checked;
                    break;
                }

            case 4:
                {
                    System.Windows.Controls.Primitives.ToggleButton targetBuffer = (System.Windows.Controls.CheckBox)target;
                    targetBuffer.Checked += ShowExisting_Checked;
                    targetBuffer.Unchecked += ShowExisting_Checked;
                    break;
                }

            case 5:
                {
                    dgPipelineOptions = (System.Windows.Controls.DataGrid)target;
                    break;
                }

            case 8:
                {
                    btnOk = (System.Windows.Controls.Button)target;
                    break;
                }

            case 9:
                {
                    btnCancel = (System.Windows.Controls.Button)target;
                    break;
                }

            default:
                {
                    _contentLoaded = true;
                    break;
                }
        }
    }

    /// <summary>
    /// Id 6 is the import checkbox inside each grid row, whose Checked and Unchecked both run
    /// Import_Checked. Id 7 is a style that gets a MouseLeftButtonUp setter calling
    /// MoveFocusAbbreviation.
    /// </summary>
    [DebuggerNonUserCode, System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.7.0"), EditorBrowsable(EditorBrowsableState.Never)]
    public void System_Windows_Markup_IStyleConnector_Connect(int connectionId, object target)
    {
        if (connectionId == 6)
        {
            System.Windows.Controls.Primitives.ToggleButton targetBuffer = (System.Windows.Controls.CheckBox)target;
            targetBuffer.Checked += Import_Checked;
            targetBuffer.Unchecked += Import_Checked;
        }

        if (connectionId == 7)
        {
            var eventSetter = new System.Windows.EventSetter();
            eventSetter.Event = System.Windows.UIElement.MouseLeftButtonUpEvent;
            eventSetter.Handler = new System.Windows.Input.MouseButtonEventHandler(MoveFocusAbbreviation);
            ((System.Windows.Style)target).Setters.Add(eventSetter);
        }
    }

    /// <summary>
    /// Explicit interface entry point that forwards to the public method above.
    /// </summary>
    void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
    {
        this.System_Windows_Markup_IStyleConnector_Connect(connectionId, target);
    }
}
