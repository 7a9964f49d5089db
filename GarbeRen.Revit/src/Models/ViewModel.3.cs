/*
 * Represents one Revit view in the WPF user interface as a DependencyObject whose dependency
 * properties hold the view's identity, check and selection state, export flags, and interior and
 * exterior auto-dimension settings. GetAutoDimSettings fills the dimension settings from
 * extensible-storage entities on the view. UpdateWallInstanceDimMode resolves the interior
 * dimension mode for one wall from the project, wall-type and view levels. Property-changed
 * callbacks keep related values consistent: relocate factors are reset or reformatted, and a
 * view-level wall mode is pushed to wall types without their own override. Setting NewOptSet or
 * NewSourceView reruns FilterView, which rebuilds FilteredViewList from FullAvailableViewList.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Every value is stored as a dependency property so it can be bound from XAML. A property
    /// registered without metadata starts at its type default, which is null for references and
    /// false for bool, until a constructor sets it. The IsLoading and IsUserClick flags gate the
    /// change callbacks, so the order in which properties are assigned matters.
    /// </summary>
    public class ViewModel : DependencyObject
    {
        #region View, ViewTypeAndTitle, ToolTip, IsEnabled, IsChecked, IsSelected, IsExpanded, ExportOptionSets
        /// <summary>
        /// Holds the Revit view this model wraps. The View constructor sets it, but the
        /// parameterless constructor leaves it null. GetAutoDimSettings and
        /// UpdateWallInstanceDimMode both read View.
        /// </summary>
        public static DependencyProperty ViewProperty = DependencyProperty.Register("View", typeof(View), typeof(ViewModel));
        public View View
        {
            get { return (View)GetValue(ViewProperty); }
            set { SetValue(ViewProperty, value); }
        }

        /// <summary>
        /// Copy of View.Id.Value taken at construction, so bindings can show the id without
        /// touching the Revit element.
        /// </summary>
        public static DependencyProperty ViewIdProperty = DependencyProperty.Register("ViewId", typeof(long), typeof(ViewModel));
        public long ViewId
        {
            get { return (long)GetValue(ViewIdProperty); }
            set { SetValue(ViewIdProperty, value); }
        }

        public static DependencyProperty ViewTypeProperty = DependencyProperty.Register("ViewType", typeof(string), typeof(ViewModel));
        public string ViewType
        {
            get { return (string)GetValue(ViewTypeProperty); }
            set { SetValue(ViewTypeProperty, value); }
        }

        public static DependencyProperty ViewTitleProperty = DependencyProperty.Register("ViewTitle", typeof(string), typeof(ViewModel));
        public string ViewTitle
        {
            get { return (string)GetValue(ViewTitleProperty); }
            set { SetValue(ViewTitleProperty, value); }
        }

        /// <summary>
        /// Built in the View constructor as ViewType, then ": ", then ViewTitle.
        /// </summary>
        public static DependencyProperty ViewTypeAndTitleProperty = DependencyProperty.Register("ViewTypeAndTitle", typeof(string), typeof(ViewModel));
        public string ViewTypeAndTitle
        {
            get { return (string)GetValue(ViewTypeAndTitleProperty); }
            set { SetValue(ViewTypeAndTitleProperty, value); }
        }

        public static DependencyProperty ToolTipProperty = DependencyProperty.Register("ToolTip", typeof(string), typeof(ViewModel));
        public string ToolTip
        {
            get { return (string)GetValue(ToolTipProperty); }
            set { SetValue(ToolTipProperty, value); }
        }

        public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(ViewModel));
        public bool IsEnabled
        {
            get { return (bool)GetValue(IsEnabledProperty); }
            set { SetValue(IsEnabledProperty, value); }
        }

        /// <summary>
        /// Nullable so a tree checkbox can show a third, indeterminate state.
        /// UpdateWallInstanceDimMode only treats a view as active when this is exactly true; null
        /// and false both mean inactive there.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(ViewModel));
        public bool? IsChecked
        {
            get { return (bool?)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewModel));
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewModel));
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        /// <summary>
        /// Both constructors start this as an empty collection, so callers can add to it without a
        /// null check.
        /// </summary>
        public static DependencyProperty ExportOptionSetsProperty = DependencyProperty.Register("ExportOptionSets", typeof(ObservableCollection<OptSet>), typeof(ViewModel));
        public ObservableCollection<OptSet> ExportOptionSets
        {
            get { return (ObservableCollection<OptSet>)GetValue(ExportOptionSetsProperty); }
            set { SetValue(ExportOptionSetsProperty, value); }
        }
        #endregion

        #region Export
        /// <summary>
        /// Plain flags with no callback; setting them has no side effect inside this class.
        /// </summary>
        public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(ViewModel));
        public bool ExportFBX
        {
            get { return (bool)GetValue(ExportFBXProperty); }
            set { SetValue(ExportFBXProperty, value); }
        }

        public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(ViewModel));
        public bool ExportIFC
        {
            get { return (bool)GetValue(ExportIFCProperty); }
            set { SetValue(ExportIFCProperty, value); }
        }
        #endregion

        #region AutoDimInteriorType, IntAutoDimHideDims, IntAutoDimWallMode, IntAutoDimWallTypes, SelIntAutoDimWallType, IgnoreProjIntAutoDimWallTypes, AutoDimWallType, AutoDimOpeningType, AutoDimSpacing, ExtOpgAutoDimHideDims, ExtWallAutoDimHideDims, IntAutoDimRelocateDims, ExtOpgAutoDimRelocateDims, ExtWallAutoDimRelocateDims, IntAutoDimRelocateWidthFactor, ExtOpgAutoDimRelocateWidthFactor, ExtOpgAutoDimRelocateHeightFactor, ExtWallAutoDimRelocateWidthFactor, ExtWallAutoDimRelocateHeightFactor
        /// <summary>
        /// These three dimension types are looked up by ElementId from the view's entities in
        /// GetAutoDimSettings and stay null when no entity is stored.
        /// </summary>
        public static readonly DependencyProperty AutoDimInteriorTypeProperty = DependencyProperty.Register("AutoDimInteriorType", typeof(DimensionType), typeof(ViewModel));
        public DimensionType AutoDimInteriorType
        {
            get { return (DimensionType)GetValue(AutoDimInteriorTypeProperty); }
            set { SetValue(AutoDimInteriorTypeProperty, value); }
        }

        /// <summary>
        /// GetAutoDimSettings replaces this and the other two hide-dimension models on every call,
        /// which discards any earlier user input.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimHideDimsProperty = DependencyProperty.Register("IntAutoDimHideDims", typeof(UnitViewModel), typeof(ViewModel));
        public UnitViewModel IntAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(IntAutoDimHideDimsProperty); }
            set { SetValue(IntAutoDimHideDimsProperty, value); }
        }

        /// <summary>
        /// The view-level default interior wall mode. The change callback pushes a new value down
        /// to the matching entries of IntAutoDimWallTypes.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallModeProperty = DependencyProperty.Register("IntAutoDimWallMode", typeof(EnumModel), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimWallModeChanged));
        public EnumModel IntAutoDimWallMode
        {
            get { return (EnumModel)GetValue(IntAutoDimWallModeProperty); }
            set { SetValue(IntAutoDimWallModeProperty, value); }
        }
        /// <summary>
        /// Runs on every change of IntAutoDimWallMode. While IsLoading is true it does nothing, so
        /// the constructors and UpdateWallInstanceDimMode can assign the mode without rewriting
        /// wall types.
        /// </summary>
        private static void OnIntAutoDimWallModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnIntAutoDimWallModeChanged"));

            ViewModel vm = (ViewModel)d;
            // The constructors set the mode before IntAutoDimWallTypes exists. Because IsLoading
            // is true at that point, the loop is skipped and never enumerates a null collection.
            if (!vm.IsLoading)
            {
                foreach (WallTypeModel wt in vm.IntAutoDimWallTypes)
                {
                    // A wall type checked at view level keeps its own mode. A wall type checked at
                    // project level keeps its mode unless the view ignores project overrides.
                    // Example: with IgnoreProjIntAutoDimWallTypes false, a wall type with
                    // IsCheckedProjectLevel true is left unchanged, and an unchecked one receives
                    // the new view mode.
                    if (!wt.IsCheckedViewLevel)
                    {
                        if (!wt.IsCheckedProjectLevel || vm.IgnoreProjIntAutoDimWallTypes)
                        {
                            // Shares the same EnumModel instance with the view rather than a copy.
                            wt.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// GetAutoDimSettings fills this from SettingTools.GetWallTypes. An entry marked
        /// IsCheckedViewLevel carries a per-view mode override.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallTypesProperty = DependencyProperty.Register("IntAutoDimWallTypes", typeof(ObservableCollection<WallTypeModel>), typeof(ViewModel));
        public ObservableCollection<WallTypeModel> IntAutoDimWallTypes
        {
            get { return (ObservableCollection<WallTypeModel>)GetValue(IntAutoDimWallTypesProperty); }
            set { SetValue(IntAutoDimWallTypesProperty, value); }
        }

        public static readonly DependencyProperty SelIntAutoDimWallTypeProperty = DependencyProperty.Register("SelIntAutoDimWallType", typeof(WallTypeModel), typeof(ViewModel));
        public WallTypeModel SelIntAutoDimWallType
        {
            get { return (WallTypeModel)GetValue(SelIntAutoDimWallTypeProperty); }
            set { SetValue(SelIntAutoDimWallTypeProperty, value); }
        }

        /// <summary>
        /// When true, view-level settings take precedence over wall types checked at project level.
        /// This applies both here and in UpdateWallInstanceDimMode.
        /// </summary>
        public static readonly DependencyProperty IgnoreProjIntAutoDimWallTypesProperty = DependencyProperty.Register("IgnoreProjIntAutoDimWallTypes", typeof(bool), typeof(ViewModel));
        public bool IgnoreProjIntAutoDimWallTypes
        {
            get { return (bool)GetValue(IgnoreProjIntAutoDimWallTypesProperty); }
            set { SetValue(IgnoreProjIntAutoDimWallTypesProperty, value); }
        }

        public static readonly DependencyProperty AutoDimWallTypeProperty = DependencyProperty.Register("AutoDimWallType", typeof(DimensionType), typeof(ViewModel));
        public DimensionType AutoDimWallType
        {
            get { return (DimensionType)GetValue(AutoDimWallTypeProperty); }
            set { SetValue(AutoDimWallTypeProperty, value); }
        }

        public static readonly DependencyProperty AutoDimOpeningTypeProperty = DependencyProperty.Register("AutoDimOpeningType", typeof(DimensionType), typeof(ViewModel));
        public DimensionType AutoDimOpeningType
        {
            get { return (DimensionType)GetValue(AutoDimOpeningTypeProperty); }
            set { SetValue(AutoDimOpeningTypeProperty, value); }
        }

        /// <summary>
        /// Created in GetAutoDimSettings only when a spacing or hide-overall entity is stored on
        /// the view; otherwise it stays null.
        /// </summary>
        public static DependencyProperty AutoDimSpacingProperty = DependencyProperty.Register("AutoDimSpacing", typeof(AutoDimSpacing), typeof(ViewModel));
        public AutoDimSpacing AutoDimSpacing
        {
            get { return (AutoDimSpacing)GetValue(AutoDimSpacingProperty); }
            set { SetValue(AutoDimSpacingProperty, value); }
        }

        public static readonly DependencyProperty ExtOpgAutoDimHideDimsProperty = DependencyProperty.Register("ExtOpgAutoDimHideDims", typeof(UnitViewModel), typeof(ViewModel));
        public UnitViewModel ExtOpgAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(ExtOpgAutoDimHideDimsProperty); }
            set { SetValue(ExtOpgAutoDimHideDimsProperty, value); }
        }

        public static readonly DependencyProperty ExtWallAutoDimHideDimsProperty = DependencyProperty.Register("ExtWallAutoDimHideDims", typeof(UnitViewModel), typeof(ViewModel));
        public UnitViewModel ExtWallAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(ExtWallAutoDimHideDimsProperty); }
            set { SetValue(ExtWallAutoDimHideDimsProperty, value); }
        }

        /// <summary>
        /// Turning relocation off resets the width factor to "1". Turning it on leaves the factor
        /// untouched.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateDimsProperty = DependencyProperty.Register("IntAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimRelocateDimsChanged));
        public bool IntAutoDimRelocateDims
        {
            get { return (bool)GetValue(IntAutoDimRelocateDimsProperty); }
            set { SetValue(IntAutoDimRelocateDimsProperty, value); }
        }
        /// <summary>
        /// Dependency property callbacks fire only when the value actually changes. Assigning false
        /// while the value is already false therefore does not reset the factor.
        /// </summary>
        private static void OnIntAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ViewModel vm = (ViewModel)d;
            if (!vm.IntAutoDimRelocateDims) { vm.IntAutoDimRelocateWidthFactor = "1"; }
        }

        /// <summary>
        /// Same rule for exterior openings, except that both the width and the height factor reset
        /// to "1" when relocation is switched off.
        /// </summary>
        public static readonly DependencyProperty ExtOpgAutoDimRelocateDimsProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateDimsChanged));
        public bool ExtOpgAutoDimRelocateDims
        {
            get { return (bool)GetValue(ExtOpgAutoDimRelocateDimsProperty); }
            set { SetValue(ExtOpgAutoDimRelocateDimsProperty, value); }
        }
        private static void OnExtOpgAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ViewModel vm = (ViewModel)d;
            if (!vm.ExtOpgAutoDimRelocateDims) { vm.ExtOpgAutoDimRelocateWidthFactor = "1"; vm.ExtOpgAutoDimRelocateHeightFactor = "1"; }
        }

        /// <summary>
        /// Same rule for exterior walls: both factors reset to "1" when this changes to false.
        /// </summary>
        public static readonly DependencyProperty ExtWallAutoDimRelocateDimsProperty = DependencyProperty.Register("ExtWallAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateDimsChanged));
        public bool ExtWallAutoDimRelocateDims
        {
            get { return (bool)GetValue(ExtWallAutoDimRelocateDimsProperty); }
            set { SetValue(ExtWallAutoDimRelocateDimsProperty, value); }
        }
        private static void OnExtWallAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnExtWallAutoDimRelocateDimsChanged"));

            ViewModel vm = (ViewModel)d;
            if (!vm.ExtWallAutoDimRelocateDims) { vm.ExtWallAutoDimRelocateWidthFactor = "1"; vm.ExtWallAutoDimRelocateHeightFactor = "1"; }
        }

        /// <summary>
        /// Stored as text rather than a number so the UI can bind it to a text box. The change
        /// callback rewrites each new value into its normalised form.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("IntAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimRelocateWidthFactorChanged));
        public string IntAutoDimRelocateWidthFactor
        {
            get { return (string)GetValue(IntAutoDimRelocateWidthFactorProperty); }
            set { SetValue(IntAutoDimRelocateWidthFactorProperty, value); }
        }
        /// <summary>
        /// IsUserClick is true everywhere except inside these factor callbacks. The callback
        /// therefore runs for every change, including the "1" set in the constructors and the
        /// values loaded by GetAutoDimSettings, not only for typed input.
        /// </summary>
        private static void OnIntAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnIntAutoDimRelocateWidthFactorChanged"));

            ViewModel vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                // Clearing the flag first matters: writing the formatted text back fires this same
                // callback again. With the flag off, that nested call returns at once instead of
                // recursing.
                vm.IsUserClick = false;
                // The text is normalised with a precision of 6 through GarbeRenDefaults. Every
                // later reader sees the formatted string, not the raw input.
                vm.IntAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.IntAutoDimRelocateWidthFactor, 6);
                // Restored after the write so the next change is formatted again.
                vm.IsUserClick = true;
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateWidthFactorChanged));
        public string ExtOpgAutoDimRelocateWidthFactor
        {
            get { return (string)GetValue(ExtOpgAutoDimRelocateWidthFactorProperty); }
            set { SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value); }
        }
        /// <summary>
        /// Same guarded reformatting as the interior width factor. The precision-6 normalisation
        /// applies here and to the other three exterior factor callbacks below.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnExtOpgAutoDimRelocateWidthFactorChanged"));

            ViewModel vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtOpgAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateWidthFactor, 6);
                vm.IsUserClick = true;
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateHeightFactorProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateHeightFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateHeightFactorChanged));
        public string ExtOpgAutoDimRelocateHeightFactor
        {
            get { return (string)GetValue(ExtOpgAutoDimRelocateHeightFactorProperty); }
            set { SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value); }
        }
        /// <summary>
        /// Height factor for exterior openings. GetAutoDimSettings loads it from the second part of
        /// the comma-separated stored value.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnExtOpgAutoDimRelocateHeightFactorChanged"));

            ViewModel vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtOpgAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateHeightFactor, 6);
                vm.IsUserClick = true;
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("ExtWallAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateWidthFactorChanged));
        public string ExtWallAutoDimRelocateWidthFactor
        {
            get { return (string)GetValue(ExtWallAutoDimRelocateWidthFactorProperty); }
            set { SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value); }
        }
        /// <summary>
        /// Width factor for exterior walls, reformatted under the same IsUserClick guard.
        /// </summary>
        private static void OnExtWallAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnExtWallAutoDimRelocateWidthFactorChanged"));

            ViewModel vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtWallAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateWidthFactor, 6);
                vm.IsUserClick = true;
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateHeightFactorProperty = DependencyProperty.Register("ExtWallAutoDimRelocateHeightFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateHeightFactorChanged));
        public string ExtWallAutoDimRelocateHeightFactor
        {
            get { return (string)GetValue(ExtWallAutoDimRelocateHeightFactorProperty); }
            set { SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value); }
        }
        /// <summary>
        /// Height factor for exterior walls, taken from the second comma-separated part of the
        /// stored value.
        /// </summary>
        private static void OnExtWallAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnExtWallAutoDimRelocateHeightFactorChanged"));

            ViewModel vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtWallAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateHeightFactor, 6);
                vm.IsUserClick = true;
            }
        }
        #endregion

        #region ParentSheet, OptSetCode, SourceViewName, NewOptSet, NewSourceView, NewView, FullAvailableViewList, FilteredViewList
        /// <summary>
        /// Default null; nothing in this class assigns it.
        /// </summary>
        public static readonly DependencyProperty ParentSheetProperty = DependencyProperty.Register("ParentSheet", typeof(ViewSheet), typeof(ViewModel));
        public ViewSheet ParentSheet
        {
            get { return (ViewSheet)GetValue(ParentSheetProperty); }
            set { SetValue(ParentSheetProperty, value); }
        }

        /// <summary>
        /// Both constructors set this and SourceViewName to empty strings. Nothing else in this
        /// class assigns them, and FilterView reads its own values from storage instead.
        /// </summary>
        public static readonly DependencyProperty OptSetCodeProperty = DependencyProperty.Register("OptSetCode", typeof(string), typeof(ViewModel));
        public string OptSetCode
        {
            get { return (string)GetValue(OptSetCodeProperty); }
            set { SetValue(OptSetCodeProperty, value); }
        }

        public static readonly DependencyProperty SourceViewNameProperty = DependencyProperty.Register("SourceViewName", typeof(string), typeof(ViewModel));
        public string SourceViewName
        {
            get { return (string)GetValue(SourceViewNameProperty); }
            set { SetValue(SourceViewNameProperty, value); }
        }

        /// <summary>
        /// Option set chosen as a filter. Any change, including back to null, reruns FilterView.
        /// </summary>
        public static readonly DependencyProperty NewOptSetProperty = DependencyProperty.Register("NewOptSet", typeof(OptSet), typeof(ViewModel), new FrameworkPropertyMetadata(OnNewOptSetChanged));
        public OptSet NewOptSet
        {
            get { return (OptSet)GetValue(NewOptSetProperty); }
            set { SetValue(NewOptSetProperty, value); }
        }
        /// <summary>
        /// Recomputes the filtered list immediately. FullAvailableViewList must therefore already
        /// be assigned before NewOptSet is set.
        /// </summary>
        private static void OnNewOptSetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnNewOptSetChanged"));

            ViewModel vm = (ViewModel)d;
            FilterView(vm);
        }

        /// <summary>
        /// Another ViewModel used as the source-view filter; its ViewTitle is compared with the
        /// SourceViewName stored on each candidate view.
        /// </summary>
        public static readonly DependencyProperty NewSourceViewProperty = DependencyProperty.Register("NewSourceView", typeof(ViewModel), typeof(ViewModel), new FrameworkPropertyMetadata(OnNewSourceViewChanged));
        public ViewModel NewSourceView
        {
            get { return (ViewModel)GetValue(NewSourceViewProperty); }
            set { SetValue(NewSourceViewProperty, value); }
        }
        /// <summary>
        /// Like OnNewOptSetChanged, this requires FullAvailableViewList to be assigned beforehand.
        /// </summary>
        private static void OnNewSourceViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "OnNewSourceViewChanged"));

            ViewModel vm = (ViewModel)d;
            FilterView(vm);
        }

        /// <summary>
        /// FilterView sets this automatically when filtering narrows the list to a single,
        /// non-wildcard match.
        /// </summary>
        public static readonly DependencyProperty NewViewProperty = DependencyProperty.Register("NewView", typeof(View), typeof(ViewModel));
        public View NewView
        {
            get { return (View)GetValue(NewViewProperty); }
            set { SetValue(NewViewProperty, value); }
        }

        /// <summary>
        /// Unfiltered list of candidate views that FilterView reads from. It has no callback, so
        /// replacing it does not refresh FilteredViewList.
        /// </summary>
        public static readonly DependencyProperty FullAvailableViewListProperty = DependencyProperty.Register("FullAvailableViewList", typeof(ObservableCollection<View>), typeof(ViewModel));
        public ObservableCollection<View> FullAvailableViewList
        {
            get { return (ObservableCollection<View>)GetValue(FullAvailableViewListProperty); }
            set { SetValue(FullAvailableViewListProperty, value); }
        }

        /// <summary>
        /// Replaced with a new collection on every FilterView run rather than cleared in place, so
        /// bindings receive a new instance.
        /// </summary>
        public static readonly DependencyProperty FilteredViewListProperty = DependencyProperty.Register("FilteredViewList", typeof(ObservableCollection<View>), typeof(ViewModel));
        public ObservableCollection<View> FilteredViewList
        {
            get { return (ObservableCollection<View>)GetValue(FilteredViewListProperty); }
            set { SetValue(FilteredViewListProperty, value); }
        }

        /// <summary>
        /// Keeps each view from FullAvailableViewList whose stored option-set code and source-view
        /// name match NewOptSet.Code and NewSourceView.ViewTitle. A value of "*" acts as a
        /// wildcard, and an unset filter matches everything.
        /// </summary>
        private static void FilterView(ViewModel vm)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "FilterView"));

            vm.FilteredViewList = new ObservableCollection<View>();
            foreach (View v in vm.FullAvailableViewList)
            {
                // Reads the master-set entity from each candidate view. That entity holds the
                // option-set code and source-view name the view was created with.
                IElementDao elementDao = ElementDaoFactory.Create(v);
                IEntityDao dataEntityDao = elementDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                try
                {
                    string viewOptSetCode = "";
                    string viewSourceViewName = "";
                    // A view without a valid entity keeps both values as empty strings. It can
                    // then match only a filter whose code or title is itself an empty string.
                    if (dataEntityDao.IsValid())
                    {
                        viewOptSetCode = dataEntityDao.Get<string>("OptionSetCode");
                        viewSourceViewName = dataEntityDao.Get<string>("SourceViewName");
                    }

                    // These stay empty when a filter is unset. Dereferencing a null NewOptSet or
                    // NewSourceView throws, and the catch below logs a warning and keeps the empty
                    // default.
                    string targetOptSetCode = "";
                    string targetSourceViewViewName = "";
                    try
                    {
                        targetOptSetCode = vm.NewOptSet.Code;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    try
                    {
                        targetSourceViewViewName = vm.NewSourceView.ViewTitle;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    if (vm.NewOptSet != null && vm.NewSourceView != null)
                    {
                        // Both filters set and both values equal: an exact match.
                        if (targetOptSetCode.CompareTo(viewOptSetCode) == 0 && targetSourceViewViewName.CompareTo(viewSourceViewName) == 0)
                        {
                            vm.FilteredViewList.Add(v);
                        }
                        else if (targetOptSetCode == "*" && targetSourceViewViewName == "*")
                        {
                            // Both filters set and both are "*": every view passes, whatever it
                            // stores.
                            vm.FilteredViewList.Add(v);
                        }
                        else if (targetOptSetCode == "*" && targetSourceViewViewName == viewSourceViewName)
                        {
                            // Option-set wildcard with a specific source view. Example: code "*"
                            // with title "Level 1" keeps every view whose stored SourceViewName is
                            // "Level 1", whatever its code.
                            vm.FilteredViewList.Add(v);
                        }
                        else if (targetOptSetCode == viewOptSetCode && targetSourceViewViewName == "*")
                        {
                            // Specific option set with a source-view wildcard: keeps every view
                            // with that code, whatever its source view.
                            vm.FilteredViewList.Add(v);
                        }
                    }
                    else if (vm.NewOptSet == null && vm.NewSourceView != null)
                    {
                        // Only a source view is chosen, so only the name is compared. A "*" here
                        // is compared literally and is not a wildcard.
                        if (targetSourceViewViewName.CompareTo(viewSourceViewName) == 0)
                        {
                            vm.FilteredViewList.Add(v);
                        }
                    }
                    else if (vm.NewOptSet != null && vm.NewSourceView == null)
                    {
                        // Only an option set is chosen, so only the code is compared. As in the
                        // branch above, "*" is not treated as a wildcard here.
                        if (targetOptSetCode.CompareTo(viewOptSetCode) == 0)
                        {
                            vm.FilteredViewList.Add(v);
                        }
                    }
                    else
                    {
                        // With neither filter set, every available view is kept.
                        vm.FilteredViewList.Add(v);
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one view is logged and skipped, so the remaining views are
                    // still filtered.
                    Logger.LogWarning(ex);
                }
            }

            // Auto-selection needs exactly one result. Zero or several results leave NewView
            // unchanged.
            if (vm.FilteredViewList.Count == 1)
            {
                if (vm.NewOptSet != null && vm.NewSourceView != null)
                {
                    // A wildcard filter never auto-selects, even when only one view passes it.
                    if (vm.NewOptSet.Code != "*" && vm.NewSourceView.ViewTitle != "*")
                    {
                        vm.NewView = vm.FilteredViewList[0];
                    }
                }
            }
        }
        #endregion

        #region IsNotRemoved
        /// <summary>
        /// Both constructors set this to true; nothing else in this class changes it.
        /// </summary>
        public static DependencyProperty IsNotRemovedProperty = DependencyProperty.Register("IsNotRemoved", typeof(bool), typeof(ViewModel));
        public bool IsNotRemoved
        {
            get { return (bool)GetValue(IsNotRemovedProperty); }
            set { SetValue(IsNotRemovedProperty, value); }
        }

        /// <summary>
        /// Nullable like IsChecked. No constructor sets it, so it starts as null.
        /// </summary>
        public static DependencyProperty IsPrimarySolveViewProperty = DependencyProperty.Register("IsPrimarySolveView", typeof(bool?), typeof(ViewModel));
        public bool? IsPrimarySolveView
        {
            get { return (bool?)GetValue(IsPrimarySolveViewProperty); }
            set { SetValue(IsPrimarySolveViewProperty, value); }
        }
        #endregion
        #region RevitLinks
        /// <summary>
        /// Both constructors create this as an empty collection.
        /// </summary>
        public static readonly DependencyProperty RevitLinksProperty = DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<RevitLinkModel>), typeof(ViewModel));
        public ObservableCollection<RevitLinkModel> RevitLinks
        {
            get { return (ObservableCollection<RevitLinkModel>)GetValue(RevitLinksProperty); }
            set { SetValue(RevitLinksProperty, value); }
        }
        #endregion
        #region Bubbles
        #region Bubbles
        /// <summary>
        /// Only the View constructor creates this collection; the parameterless constructor leaves
        /// it null.
        /// </summary>
        public static DependencyProperty BubblesProperty = DependencyProperty.Register("Bubbles", typeof(ObservableCollection<DetailBubbleModel>), typeof(ViewModel));
        public ObservableCollection<DetailBubbleModel> Bubbles
        {
            get { return (ObservableCollection<DetailBubbleModel>)GetValue(BubblesProperty); }
            set { SetValue(BubblesProperty, value); }
        }
        #endregion
        #endregion

        /// <summary>
        /// Convenience overload that also loads the project XML passed on to AutoDimSpacing.
        /// </summary>
        public void GetAutoDimSettings(Document doc)
        {
            GetAutoDimSettings(doc, false);
        }
        /// <summary>
        /// Reads every auto-dimension setting stored on View and writes it into the matching
        /// properties. Settings with no stored entity keep their current values, except the three
        /// hide-dimension models and IntAutoDimWallTypes, which are always replaced. View must be
        /// set before this is called.
        /// </summary>
        public void GetAutoDimSettings(Document doc, bool skipGetGarbeRenXml)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "GetAutoDimSettings"));

            string garbeRenString = String.Empty;
            // When skipGetGarbeRenXml is true, the string stays empty and AutoDimSpacing is built
            // without project XML.
            if (!skipGetGarbeRenXml)
            {
                garbeRenString = GarbeRenDefaults.GetGarbeRenXML(doc);
            }

            ExtOpgAutoDimHideDims = new UnitViewModel(doc);
            ExtWallAutoDimHideDims = new UnitViewModel(doc);
            IntAutoDimHideDims = new UnitViewModel(doc);

            // Each schema below matches one stored setting. An entity that is not valid means the
            // setting was never saved on this view.
            IElementDao elementDao = ElementDaoFactory.Create(View);
            SchemaDto autoDimIntTypeSchema = SchemaProvider.AutoDimIntTypeSchema();
            SchemaDto autoDimOpeningTypeSchema = SchemaProvider.AutoDimOpeningTypeSchema();
            SchemaDto autoDimWallTypeSchema = SchemaProvider.AutoDimWallTypeSchema();
            SchemaDto autoDimSpacingSchema = SchemaProvider.AutoDimSpacingSchema();
            SchemaDto extAutoDimHideOverallSchema = SchemaProvider.ExtAutoDimHideOverallSchema();
            SchemaDto intAutoDimHideDimensionsSchema = SchemaProvider.IntAutoDimHideDimensionsSchema();
            SchemaDto extOpgAutoDimHideDimensionsSchema = SchemaProvider.ExtOpgAutoDimHideDimensionsSchema();
            SchemaDto extWallAutoDimHideDimensionsSchema = SchemaProvider.ExtWallAutoDimHideDimensionsSchema();
            SchemaDto intAutoDimRelocateDimensionsSchema = SchemaProvider.IntAutoDimRelocateDimensionsSchema();
            SchemaDto extOpgAutoDimRelocateDimensionsSchema = SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema();
            SchemaDto extWallAutoDimRelocateDimensionsSchema = SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema();
            SchemaDto intAutoDimWallModeSchema = SchemaProvider.IntAutoDimWallModeSchema();
            SchemaDto intAutoDimWallTypeOverridesSchema = SchemaProvider.IntAutoDimWallTypeOverridesSchema();
            SchemaDto intAutoDimWallTypeOverrideSchema = SchemaProvider.IntAutoDimWallTypeOverrideSchema();

            IEntityDao autoDimIntTypeEntity = elementDao.GetEntity(autoDimIntTypeSchema);
            IEntityDao autoDimOpeningTypeEntity = elementDao.GetEntity(autoDimOpeningTypeSchema);
            IEntityDao autoDimWallTypeEntity = elementDao.GetEntity(autoDimWallTypeSchema);
            IEntityDao autoDimSpacingEntity = elementDao.GetEntity(autoDimSpacingSchema);
            IEntityDao extAutoDimHideOverallEntity = elementDao.GetEntity(extAutoDimHideOverallSchema);
            IEntityDao intAutoDimHideDimensionsEntity = elementDao.GetEntity(intAutoDimHideDimensionsSchema);
            IEntityDao extOpgAutoDimHideDimensionsEntity = elementDao.GetEntity(extOpgAutoDimHideDimensionsSchema);
            IEntityDao extWallAutoDimHideDimensionsEntity = elementDao.GetEntity(extWallAutoDimHideDimensionsSchema);
            IEntityDao intAutoDimRelocateDimensionsEntity = elementDao.GetEntity(intAutoDimRelocateDimensionsSchema);
            IEntityDao extOpgAutoDimRelocateDimensionsEntity = elementDao.GetEntity(extOpgAutoDimRelocateDimensionsSchema);
            IEntityDao extWallAutoDimRelocateDimensionsEntity = elementDao.GetEntity(extWallAutoDimRelocateDimensionsSchema);
            IEntityDao intAutoDimWallModeEntity = elementDao.GetEntity(intAutoDimWallModeSchema);
            IEntityDao intAutoDimWallTypeOverridesEntity = elementDao.GetEntity(intAutoDimWallTypeOverridesSchema);

            // The stored value is an ElementId resolved against doc and cast to DimensionType.
            if (autoDimIntTypeEntity.IsValid()) { AutoDimInteriorType = (DimensionType)doc.GetElement(autoDimIntTypeEntity.Get<ElementId>(FieldFactory.CreateField(autoDimIntTypeSchema, "Value"))); }
            if (autoDimOpeningTypeEntity.IsValid()) { AutoDimOpeningType = (DimensionType)doc.GetElement(autoDimOpeningTypeEntity.Get<ElementId>(FieldFactory.CreateField(autoDimOpeningTypeSchema, "Value"))); }
            if (autoDimWallTypeEntity.IsValid()) { AutoDimWallType = (DimensionType)doc.GetElement(autoDimWallTypeEntity.Get<ElementId>(FieldFactory.CreateField(autoDimWallTypeSchema, "Value"))); }

            // Hide-dimension thresholds are stored as text in inches and converted to a display
            // string for the document's unit system, with millimetres passed as the unit.
            if (intAutoDimHideDimensionsEntity.IsValid()) { IntAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(intAutoDimHideDimensionsEntity.Get<string>(FieldFactory.CreateField(intAutoDimHideDimensionsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters); }
            if (intAutoDimHideDimensionsEntity.IsValid()) { IntAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(intAutoDimHideDimensionsEntity.Get<string>(FieldFactory.CreateField(intAutoDimHideDimensionsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters); }
            if (extOpgAutoDimHideDimensionsEntity.IsValid()) { ExtOpgAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(extOpgAutoDimHideDimensionsEntity.Get<string>(FieldFactory.CreateField(extOpgAutoDimHideDimensionsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters); }
            if (extWallAutoDimHideDimensionsEntity.IsValid()) { ExtWallAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(extWallAutoDimHideDimensionsEntity.Get<string>(FieldFactory.CreateField(extWallAutoDimHideDimensionsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters); }
            // The presence of the entity is what marks relocation as on. Setting
            // IntAutoDimRelocateDims to true first means the reset-to-"1" callback does not
            // overwrite the factor loaded next.
            if (intAutoDimRelocateDimensionsEntity.IsValid())
            {
                IntAutoDimRelocateDims = true;
                // This assignment passes through the factor callback, so the stored text is
                // reformatted with precision 6.
                IntAutoDimRelocateWidthFactor = intAutoDimRelocateDimensionsEntity.Get<string>(FieldFactory.CreateField(intAutoDimRelocateDimensionsSchema, "Value"));
            }
            if (extOpgAutoDimRelocateDimensionsEntity.IsValid())
            {
                ExtOpgAutoDimRelocateDims = true;
                try
                {
                    // Exterior factors are stored as one "width,height" string. Example: "1.5, 2"
                    // splits into "1.5" and " 2", and the trims leave "1.5" and "2".
                    string[] opgRelocFactors = extOpgAutoDimRelocateDimensionsEntity.Get<string>(FieldFactory.CreateField(extOpgAutoDimRelocateDimensionsSchema, "Value")).Split(',');
                    ExtOpgAutoDimRelocateWidthFactor = opgRelocFactors[0].Trim(',').Trim();
                    ExtOpgAutoDimRelocateHeightFactor = opgRelocFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    // A stored value with no comma throws on index 1. By then the width factor has
                    // already been assigned, and only the height keeps its earlier value.
                    Logger.LogWarning(ex);
                }
            }
            if (extWallAutoDimRelocateDimensionsEntity.IsValid())
            {
                ExtWallAutoDimRelocateDims = true;
                try
                {
                    string[] wallRelocFactors = extWallAutoDimRelocateDimensionsEntity.Get<string>(FieldFactory.CreateField(extWallAutoDimRelocateDimensionsSchema, "Value")).Split(',');
                    ExtWallAutoDimRelocateWidthFactor = wallRelocFactors[0].Trim(',').Trim();
                    ExtWallAutoDimRelocateHeightFactor = wallRelocFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // The stored integer is cast to the IntAutoDimWallMode enum, and the new EnumModel
            // takes its name from the enum member. IsLoading is not set here, so the change
            // callback runs against whatever IntAutoDimWallTypes holds at this point.
            if (intAutoDimWallModeEntity.IsValid()) { IntAutoDimWallMode wallMode = (IntAutoDimWallMode)intAutoDimWallModeEntity.Get<int>(FieldFactory.CreateField(intAutoDimWallModeSchema, "Value")); this.IntAutoDimWallMode = new EnumModel(wallMode.ToString(), (int)wallMode); }

            // The spacing object is built when either the spacing entry or the hide-overall entry
            // exists on the view. When skipGetGarbeRenXml is true, it receives an empty string in
            // place of the project XML.
            if (autoDimSpacingEntity.IsValid() || extAutoDimHideOverallEntity.IsValid()) { AutoDimSpacing = new Models.AutoDimSpacing(View, garbeRenString, doc); }

            // A fresh wall-type list is built from the document before the view-level overrides
            // are applied to it.
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>(SettingTools.GetWallTypes(doc));
            if (intAutoDimWallTypeOverridesEntity.IsValid())
            {
                // This flag is saved together with the override list, so it is read only when that
                // entity exists.
                IgnoreProjIntAutoDimWallTypes = intAutoDimWallTypeOverridesEntity.Get<bool>(FieldFactory.CreateField(intAutoDimWallTypeOverridesSchema, "IgnoreProjectWallTypeOverrides"));
                // Each sub-entity pairs a WallTypeId with an integer mode. Overrides whose wall
                // type is no longer in the document find no match and are ignored.
                foreach (Entity intAutoDimWallTypeOverride in intAutoDimWallTypeOverridesEntity.Get<IList<Entity>>("WallTypeOverrides"))
                {
                    ElementId wallTypeId = intAutoDimWallTypeOverride.Get<ElementId>("WallTypeId");
                    int WallCheckDimWallMode = intAutoDimWallTypeOverride.Get<int>("Value");
                    foreach (WallTypeModel wt in IntAutoDimWallTypes)
                    {
                        // Wall types are matched by numeric id value rather than by object
                        // identity.
                        if (wt.WallType.Id.Value == wallTypeId.Value)
                        {
                            wt.IsCheckedViewLevel = true;
                            // The override's EnumModel has an empty name and carries only the
                            // stored value.
                            wt.IntAutoDimWallMode = new EnumModel("", WallCheckDimWallMode);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the interior dimension mode that applies to one wall in this view, then selects
        /// the matching entry from IntAutoDimWallModes. Later levels override earlier ones: project
        /// default, then project wall-type override, then view-level settings.
        /// </summary>
        public void UpdateWallInstanceDimMode(Element elem, IntAutoDimWallMode ProjIntAutoDimWallMode, List<WallTypeModel> ProjIntAutoDimWallTypes, List<ViewGroup> IntAutoDimViewGroups, List<EnumModel> IntAutoDimWallModes)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "ViewModel", "UpdateWallInstanceDimMode"));

            // elem must be a Wall; any other element makes this cast throw.
            Wall wall = (Wall)elem;

            // Default to project level for finding the value for the elements Wall Type
            IntAutoDimWallMode mode = ProjIntAutoDimWallMode;

            foreach (WallTypeModel wt in ProjIntAutoDimWallTypes)
            {
                if (wt.WallType.Id.Value == wall.WallType.Id.Value)
                {
                    // A project-level wall-type mode applies only when that type is checked at
                    // project level. Either way the search stops at the first matching type.
                    if (wt.IsCheckedProjectLevel)
                    {
                        mode = (IntAutoDimWallMode)wt.IntAutoDimWallMode.Value;
                    }
                    break;
                }
            }

            // View level overrides Project Level
            foreach (ViewGroup vg in IntAutoDimViewGroups)
            {
                // Finds this view in each group by id. The settings are read from the group's
                // ViewModel entry, which may be a different instance from this.
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.View.Id.Value == this.View.Id.Value)
                    {
                        // Only a view whose checkbox is exactly true contributes view-level
                        // settings. Otherwise the project-level result stands.
                        if (vm.IsChecked == true)
                        {
                            foreach (WallTypeModel wt in vm.IntAutoDimWallTypes)
                            {
                                if (wt.WallType.Id.Value == wall.WallType.Id.Value)
                                {
                                    // A view-level wall-type override wins over everything else.
                                    if (wt.IsCheckedViewLevel)
                                    {
                                        mode = (IntAutoDimWallMode)wt.IntAutoDimWallMode.Value;
                                        break;
                                    }
                                    else
                                    {
                                        // Without a view-level override, the view's default mode
                                        // applies only if the type is not project-checked or the
                                        // view ignores project overrides. Example: project-checked
                                        // type, IgnoreProjIntAutoDimWallTypes false, so the
                                        // project value found above is kept.
                                        if (!wt.IsCheckedProjectLevel || vm.IgnoreProjIntAutoDimWallTypes)
                                        {
                                            mode = (IntAutoDimWallMode)vm.IntAutoDimWallMode.Value;
                                        }
                                        break;
                                    }
                                }
                            }
                        }
                        // Stops scanning this group once the view is found. Later groups are still
                        // scanned, so a view listed in several groups can be resolved again and
                        // overwritten.
                        break;
                    }
                }
            }

            // If no entry has the resolved value, IntAutoDimWallMode is left unchanged.
            foreach (EnumModel item in IntAutoDimWallModes)
            {
                if (item.Value == (int)mode)
                {
                    // IsLoading brackets the assignment so OnIntAutoDimWallModeChanged does not
                    // push this mode into IntAutoDimWallTypes.
                    IsLoading = true;
                    this.IntAutoDimWallMode = item;
                    IsLoading = false;
                    break;
                }
            }
        }

        /// <summary>
        /// Public so callers can suppress the wall-mode propagation themselves. It is true during
        /// both constructors and around the assignment in UpdateWallInstanceDimMode.
        /// </summary>
        public bool IsLoading = false;
        /// <summary>
        /// Initialised before any constructor body runs, so the factor callbacks already format the
        /// constructor's "1" values.
        /// </summary>
        private bool IsUserClick = true;
        /// <summary>
        /// Creates an empty model with no View, for uses that set properties later. IsLoading
        /// brackets the setup so the wall-mode callback skips its loop.
        /// </summary>
        public ViewModel()
        {
            IsLoading = true;
            IsEnabled = true;
            IsChecked = false;
            SourceViewName = "";
            OptSetCode = "";
            ViewType = "";
            ViewTitle = "";
            ViewTypeAndTitle = "";
            // The initial mode has an empty name and value -1. UpdateWallInstanceDimMode matches
            // entries by Value.
            IntAutoDimWallMode = new EnumModel("", -1);
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>();
            // Each of these assignments fires its factor callback, which reformats the "1".
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";
            ExportOptionSets = new ObservableCollection<OptSet>();
            IsNotRemoved = true;
            RevitLinks = new ObservableCollection<RevitLinkModel>();

            IsLoading = false;
        }
        /// <summary>
        /// Builds the model from a Revit view, deriving the id, type and title text from it.
        /// </summary>
        public ViewModel(View v)
        {
            IsLoading = true;
            // ViewType is read as the string value of a built-in parameter selected by its numeric
            // id.
            ViewType = v.get_Parameter((BuiltInParameter)(-1012106)).AsString();
            View = v;
            ViewId = v.Id.Value;
            // Sheet titles are prefixed with the sheet number. Example: sheet "A101" named "Plan"
            // becomes "A101 - Plan", and ViewTypeAndTitle becomes ViewType followed by ": A101 -
            // Plan".
            if (v.ViewType == Autodesk.Revit.DB.ViewType.DrawingSheet)
            {
                ViewTitle = (v as ViewSheet).SheetNumber + " - " + v.Name;
            }
            else
            {
                ViewTitle = v.Name;
            }
            ViewTypeAndTitle = ViewType + ": " + ViewTitle;
            SourceViewName = "";
            OptSetCode = "";
            IntAutoDimWallMode = new EnumModel("", -1);
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>();
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";
            IsEnabled = true;
            IsChecked = false;
            ExportOptionSets = new ObservableCollection<OptSet>();
            IsNotRemoved = true;
            RevitLinks = new ObservableCollection<RevitLinkModel>();

            // Bubbles is assigned after loading ends; it has no callback, so the order has no
            // effect on it.
            IsLoading = false;
            Bubbles = new ObservableCollection<DetailBubbleModel>();
        }
    }
}
