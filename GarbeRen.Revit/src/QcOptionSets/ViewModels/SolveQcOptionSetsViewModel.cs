/*
 * Loads QC option set items from a data service and shows them as a filtered, grouped tree for WPF
 * binding. The constructor loads the items with GetAll and builds the tree. Changing ShowReviewed,
 * or adding or removing a group, rebuilds the tree. Each rebuild passes the filtered items and a
 * snapshot of the group list to QcOptSetsGrouped, then refreshes FilterStatusText. Items with
 * Ignored status are left out unless ShowReviewed is true. GetSelectedQcOptSets applies the same
 * filter before it keeps the enabled, selected items.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.QcOptionSets.Services;

using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.QcOptionSets.ViewModels
{
  public class SolveQcOptionSetsViewModel : DependencyObject
  {
    /// <summary>
    /// Holds the same collection reference the caller passed in, with no copy and no null check. It
    /// is handed to the selection tools as the source for adding groups.
    /// </summary>
    private readonly ObservableCollection<OptGroup> _optGroups;
    private readonly IQcOptionSetDataService _dataService;

    public static readonly DependencyProperty QcOptSetsProperty =
      DependencyProperty.Register(
        nameof(QcOptSets), typeof(ObservableCollection<QcOptionSetItem>),
        typeof(SolveQcOptionSetsViewModel));

    public static readonly DependencyProperty QcOptSetsGroupedProperty =
      DependencyProperty.Register(
        nameof(QcOptSetsGrouped), typeof(OptSetGroup),
        typeof(SolveQcOptionSetsViewModel));

    public static readonly DependencyProperty QcOptSetGroupsProperty =
      DependencyProperty.Register(
        nameof(QcOptSetGroups), typeof(ObservableCollection<OptGroup>),
        typeof(SolveQcOptionSetsViewModel));

    /// <summary>
    /// Defaults to false, so Ignored items start out hidden. Every later change runs
    /// OnShowReviewedChanged, which rebuilds the tree.
    /// </summary>
    public static readonly DependencyProperty ShowReviewedProperty =
      DependencyProperty.Register(
        nameof(ShowReviewed), typeof(bool),
        typeof(SolveQcOptionSetsViewModel),
        new PropertyMetadata(false, OnShowReviewedChanged));

    public static readonly DependencyProperty FilterStatusTextProperty =
      DependencyProperty.Register(
        nameof(FilterStatusText), typeof(string),
        typeof(SolveQcOptionSetsViewModel));

    public ObservableCollection<QcOptionSetItem> QcOptSets
    {
      get => (ObservableCollection<QcOptionSetItem>)GetValue(QcOptSetsProperty);
      set => SetValue(QcOptSetsProperty, value);
    }

    public OptSetGroup QcOptSetsGrouped
    {
      get => (OptSetGroup)GetValue(QcOptSetsGroupedProperty);
      set => SetValue(QcOptSetsGroupedProperty, value);
    }

    public ObservableCollection<OptGroup> QcOptSetGroups
    {
      get => (ObservableCollection<OptGroup>)GetValue(QcOptSetGroupsProperty);
      set => SetValue(QcOptSetGroupsProperty, value);
    }

    public bool ShowReviewed
    {
      // Unboxes the stored object, since GetValue returns object.
      get => Conversions.ToBoolean(GetValue(ShowReviewedProperty));
      set => SetValue(ShowReviewedProperty, value);
    }

    public string FilterStatusText
    {
      get => Conversions.ToString(GetValue(FilterStatusTextProperty));
      set => SetValue(FilterStatusTextProperty, value);
    }

    public ICommand AddQcOptSetGroupCommand
    {
      get
      {
        // A new RelayCommand is built on every read of this property. Its can-execute check asks
        // the selection tools using both group collections.
        return new RelayCommand(
          _ => AddQcOptSetGroupCommandExecute(),
          _ => AddQcOptSetGroupCommandCanExecute());
      }
    }

    private bool AddQcOptSetGroupCommandCanExecute()
    {
      return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(
        _optGroups, QcOptSetGroups);
    }

    private void AddQcOptSetGroupCommandExecute()
    {
      SolveOptionSetsSelectionTools.AddOptSetGroup(_optGroups, QcOptSetGroups);
      RebuildTree();
    }

    public ICommand RemoveQcOptSetGroupCommand
    {
      get
      {
        return new RelayCommand(
          _ => RemoveQcOptSetGroupCommandExecute(),
          _ => RemoveQcOptSetGroupCommandCanExecute());
      }
    }

    private bool RemoveQcOptSetGroupCommandCanExecute()
    {
      return SolveOptionSetsSelectionTools
        .IsRemoveOptSetGroupAvailable(QcOptSetGroups);
    }

    private void RemoveQcOptSetGroupCommandExecute()
    {
      // RebuildTree is passed as a callback rather than called afterward as Add does, so when the
      // tree refreshes depends on RemoveOptSetGroup.
      SolveOptionSetsSelectionTools.RemoveOptSetGroup(
        QcOptSetGroups, RebuildTree);
    }

    public void RebuildTree()
    {
      Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}."
        + $"{nameof(RebuildTree)}");

      // ToList gives the tree a snapshot of the groups, so later changes to QcOptSetGroups only
      // show after the next rebuild.
      QcOptSetsGrouped.BuildOptSetTree(
        GetFilteredOptSets(),
        QcOptSetGroups.ToList(),
        false);

      UpdateFilterStatusText();
    }

    public List<OptSet> GetSelectedQcOptSets()
    {
      Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}."
        + $"{nameof(GetSelectedQcOptSets)}");

      // Uses the same filter as the tree, so a selected item hidden by the Ignored filter is never
      // returned.
      return GetFilteredOptSets()
        .Where(ost => ost.IsEnabled && ost.IsSelected)
        .ToList();
    }

    private List<OptSet> GetFilteredOptSets()
    {
      Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}."
        + $"{nameof(GetFilteredOptSets)}");

      // Example: with 5 items of which 2 are Ignored, this returns 5 when ShowReviewed is true and
      // 3 when it is false. Cast requires each QcOptionSetItem to be an OptSet, or it throws
      // during ToList.
      if (ShowReviewed)
        return QcOptSets.Cast<OptSet>().ToList();

      return QcOptSets
        .Where(item => item.Status != QcReviewStatus.Ignored)
        .Cast<OptSet>()
        .ToList();
    }

    private void UpdateFilterStatusText()
    {
      Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}."
        + $"{nameof(UpdateFilterStatusText)}");

      if (ShowReviewed)
      {
        // Counts the Ignored items. With 2 Ignored out of 5, the text becomes "(2 of 5)".
        int reviewedCount = QcOptSets
          .Where(item => item.Status == QcReviewStatus.Ignored)
          .Count();

        FilterStatusText =
          $"({reviewedCount} of {QcOptSets.Count})";
      }
      else
      {
        FilterStatusText = string.Empty;
      }
    }

    /// <summary>
    /// Static because metadata callbacks must be. d is the instance whose value changed.
    /// </summary>
    private static void OnShowReviewedChanged(
      DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Logger.LogDebug($"{nameof(SolveQcOptionSetsViewModel)}."
        + $"{nameof(OnShowReviewedChanged)}");

      var vm = (SolveQcOptionSetsViewModel)d;
      vm.RebuildTree();
    }

    public SolveQcOptionSetsViewModel(
      string lspecFile,
      ObservableCollection<OptGroup> optGroups,
      IQcOptionSetDataService dataService)
    {
      // Only dataService is checked. lspecFile and optGroups are stored as given.
      if (dataService == null)
        throw new ArgumentNullException(nameof(dataService));

      _optGroups = optGroups;
      _dataService = dataService;

      QcOptSets = new ObservableCollection<QcOptionSetItem>();
      QcOptSetGroups = new ObservableCollection<OptGroup>();
      // QcOptSetsGrouped must exist before RebuildTree below, which calls BuildOptSetTree on it.
      QcOptSetsGrouped = new OptSetGroup();
      QcOptSetsGrouped.lspecFile = lspecFile;
      FilterStatusText = string.Empty;

      // The ObservableCollection constructor copies the items GetAll returns, so later changes in
      // the service are not reflected here.
      QcOptSets = new ObservableCollection<QcOptionSetItem>(
        _dataService.GetAll());

      // Runs only after QcOptSets, QcOptSetGroups and QcOptSetsGrouped are set above, because
      // RebuildTree dereferences all three.
      RebuildTree();
    }
  }
}
