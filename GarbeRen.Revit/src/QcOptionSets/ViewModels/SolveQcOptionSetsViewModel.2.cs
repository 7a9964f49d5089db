/*
 * Loads every QC option set from the data service into QcOptSets, lets the user choose which
 * option groups form the levels of a tree, and shows the sets in the QcOptSetsGrouped tree. Adding
 * a group level and toggling ShowReviewed call RebuildTree, and removing a level hands RebuildTree
 * to the selection helper. RebuildTree drops reviewed sets unless ShowReviewed is on, rebuilds the
 * tree from that filtered list and the current levels, then refreshes the reviewed count text.
 * GetSelectedQcOptSets reads the same filtered list, so reviewed sets it hides are not returned.
 */
namespace GarbeRen.Revit.QcOptionSets.ViewModels;

// QcOptSets : collection of QC Option Sets
// QcOptSetsGrouped : tree of QC Option Sets grouped by:
//      OptGroup / OptSetGroup / OptSet
// QcOptSets, QcOptSetsGrouped, and QcOptSetGroups are DependencyProperties because they are bound in xaml

using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.QcOptionSets.Services;

public class SolveQcOptionSetsViewModel : DependencyObject
{
    public static readonly DependencyProperty QcOptSetsProperty =
        DependencyProperty.Register(nameof(QcOptSets), typeof(ObservableCollection<QcOptionSetItem>), typeof(SolveQcOptionSetsViewModel));

    public ObservableCollection<QcOptionSetItem> QcOptSets
    {
        get => (ObservableCollection<QcOptionSetItem>)GetValue(QcOptSetsProperty);
        set => SetValue(QcOptSetsProperty, value);
    }

    public static readonly DependencyProperty QcOptSetsGroupedProperty =
        DependencyProperty.Register(nameof(QcOptSetsGrouped), typeof(OptSetGroup), typeof(SolveQcOptionSetsViewModel));

    public OptSetGroup QcOptSetsGrouped
    {
        get => (OptSetGroup)GetValue(QcOptSetsGroupedProperty);
        set => SetValue(QcOptSetsGroupedProperty, value);
    }

    public static readonly DependencyProperty QcOptSetGroupsProperty =
        DependencyProperty.Register(nameof(QcOptSetGroups), typeof(ObservableCollection<OptGroup>), typeof(SolveQcOptionSetsViewModel));

    public ObservableCollection<OptGroup> QcOptSetGroups
    {
        get => (ObservableCollection<OptGroup>)GetValue(QcOptSetGroupsProperty);
        set => SetValue(QcOptSetGroupsProperty, value);
    }

    /// <summary>
    /// Defaults to false, so reviewed sets are hidden at first; each change goes through
    /// OnShowReviewedChanged, which rebuilds the tree.
    /// </summary>
    public static readonly DependencyProperty ShowReviewedProperty =
        DependencyProperty.Register(nameof(ShowReviewed), typeof(bool), typeof(SolveQcOptionSetsViewModel), new PropertyMetadata(false, OnShowReviewedChanged));

    public bool ShowReviewed
    {
        get => (bool)GetValue(ShowReviewedProperty);
        set => SetValue(ShowReviewedProperty, value);
    }

    public static readonly DependencyProperty FilterStatusTextProperty =
        DependencyProperty.Register(nameof(FilterStatusText), typeof(string), typeof(SolveQcOptionSetsViewModel));

    public string FilterStatusText
    {
        get => (string)GetValue(FilterStatusTextProperty);
        set => SetValue(FilterStatusTextProperty, value);
    }

    // OptSetGroups is a naming convention for OptTypes in GarbeRen - it contains the optGroups sent by the initial query to GarbeRen API
    public ICommand AddQcOptSetGroupCommand => new RelayCommand(_ => AddQcOptSetGroupCommandExecute(),
                                                                _ => AddQcOptSetGroupCommandCanExecute());
    private bool AddQcOptSetGroupCommandCanExecute()
    {
        // The levels that can be added come from the optGroups passed to the constructor and are
        // checked against the levels already chosen in QcOptSetGroups.
        return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(_optGroups!, QcOptSetGroups);
    }
    private void AddQcOptSetGroupCommandExecute()
    {
        SolveOptionSetsSelectionTools.AddOptSetGroup(_optGroups!, QcOptSetGroups);
        RebuildTree();
    }
    public ICommand RemoveQcOptSetGroupCommand => new RelayCommand(_ => RemoveQcOptSetGroupCommandExecute(),
                                                                   _ => RemoveQcOptSetGroupCommandCanExecute());
    private bool RemoveQcOptSetGroupCommandCanExecute()
    {
        return SolveOptionSetsSelectionTools.IsRemoveOptSetGroupAvailable(QcOptSetGroups);
    }
    private void RemoveQcOptSetGroupCommandExecute()
    {
        SolveOptionSetsSelectionTools.RemoveOptSetGroup(QcOptSetGroups, RebuildTree);
    }

    private readonly ObservableCollection<OptGroup>? _optGroups;
    private readonly IQcOptionSetDataService _dataService;

    /// <summary>
    /// Called after any change to the filter or group levels. The tree is built from scratch from
    /// the filtered sets and a snapshot list of the current levels, and the status text is then
    /// brought in line with it.
    /// </summary>
    public void RebuildTree()
    {
        Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}.{nameof(RebuildTree)}");
        QcOptSetsGrouped!.BuildOptSetTree(GetFilteredOptSets(), QcOptSetGroups!.ToList(), false);
        UpdateFilterStatusText();
    }

    private static void OnShowReviewedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}.{nameof(OnShowReviewedChanged)}");
        ((SolveQcOptionSetsViewModel)d).RebuildTree();
    }

    public List<OptSet> GetSelectedQcOptSets()
    {
        Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}.{nameof(GetSelectedQcOptSets)}");
        var filtered = GetFilteredOptSets();
        // A set counts only if it is both enabled and selected, and only if it passed the reviewed
        // filter.
        return filtered
            .Where(ost => ost.IsEnabled && ost.IsSelected)
            .ToList();
    }

    /// <summary>
    /// Cast&lt;OptSet&gt; treats each QcOptionSetItem as an OptSet. The cast is checked while the
    /// list is built, so an item that is not an OptSet throws here.
    /// </summary>
    private List<OptSet> GetFilteredOptSets()
    {
        Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}.{nameof(GetFilteredOptSets)}");
        if (ShowReviewed)
            return QcOptSets.Cast<OptSet>().ToList();

        return QcOptSets
            .Where(item => item.Status != QcReviewStatus.Reviewed)
            .Cast<OptSet>()
            .ToList();
    }

    private void UpdateFilterStatusText()
    {
        Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}.{nameof(UpdateFilterStatusText)}");
        if (!ShowReviewed)
        {
            FilterStatusText = string.Empty;
            return;
        }

        // The count covers all of QcOptSets, not the filtered list. For example, 3 reviewed sets
        // out of 10 gives "(3 of 10)". When reviewed sets are hidden, the text is empty.
        var reviewedCount = QcOptSets.Count(item => item.Status == QcReviewStatus.Reviewed);
        FilterStatusText = $"({reviewedCount} of {QcOptSets.Count})";
    }

    public SolveQcOptionSetsViewModel(string lspecFile, ObservableCollection<OptGroup> optGroups, IQcOptionSetDataService dataService)
    {
        // Only dataService is checked; optGroups is stored as given, and the group commands use it
        // with the null-forgiving operator.
        if (dataService == null) throw new ArgumentNullException(nameof(dataService));
        _optGroups = optGroups;
        _dataService = dataService;

        // The collections and the tree root are created before RebuildTree runs at the end,
        // because RebuildTree uses QcOptSetsGrouped and QcOptSetGroups without checking them for
        // null.
        QcOptSets = new ObservableCollection<QcOptionSetItem>();
        QcOptSetGroups = new ObservableCollection<OptGroup>();
        QcOptSetsGrouped = new OptSetGroup { lspecFile = lspecFile };
        FilterStatusText = string.Empty;

        // The stored sets replace the empty collection. RebuildTree then shows them with no group
        // levels yet chosen.
        QcOptSets = new ObservableCollection<QcOptionSetItem>(_dataService.GetAll());
        RebuildTree();
    }
}
