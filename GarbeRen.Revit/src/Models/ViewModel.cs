/*
 * Holds one Revit view's state as WPF dependency properties for binding: identity and labels,
 * checkbox and tree flags, export choices, auto-dimension settings, and the inputs for picking a
 * replacement view. GetAutoDimSettings fills the auto-dimension properties from extensible storage
 * entities on View and from the document. UpdateWallInstanceDimMode works out which interior wall
 * mode applies to one wall from project, view-group and view settings. Change callbacks keep
 * related values in step: a new interior wall mode is pushed to wall types, a relocate option
 * switched off resets its factors to "1", factor strings are re-formatted, and a new option set or
 * source view re-filters the candidate views. IsLoading stops the wall-mode push during
 * programmatic updates, and IsUserClick keeps the factor callbacks from re-entering themselves.
 */
#pragma warning disable IDE1006 // Naming Styles
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{

    /// <summary>
    /// Inherits DependencyObject so each registered property below supports binding and change
    /// notification; every value lives in the WPF property store and is reached through GetValue
    /// and SetValue in the wrapper properties.
    /// </summary>
    public class ViewModel : DependencyObject
    {

        /// <summary>
        /// Each registration name must match its wrapper property's name, because bindings write
        /// through the property store by name and bypass the wrappers. Properties registered
        /// without a default start at their type's default: null for references, false for bool, 0
        /// for long.
        /// </summary>
        public static DependencyProperty ViewProperty = DependencyProperty.Register("View", typeof(View), typeof(ViewModel));

        /// <summary>
        /// Filled from the view's element id value in the View constructor; the parameterless
        /// constructor leaves it at 0.
        /// </summary>
        public static DependencyProperty ViewIdProperty = DependencyProperty.Register("ViewId", typeof(long), typeof(ViewModel));

        /// <summary>
        /// Holds the text of the view's VIEW_TYPE parameter, not the Revit ViewType enum; see the
        /// View constructor.
        /// </summary>
        public static DependencyProperty ViewTypeProperty = DependencyProperty.Register("ViewType", typeof(string), typeof(ViewModel));

        public static DependencyProperty ViewTitleProperty = DependencyProperty.Register("ViewTitle", typeof(string), typeof(ViewModel));
        /// <summary>
        /// Built once in the View constructor as ViewType + ": " + ViewTitle; it is not recomputed
        /// when either part changes later.
        /// </summary>
        public static DependencyProperty ViewTypeAndTitleProperty = DependencyProperty.Register("ViewTypeAndTitle", typeof(string), typeof(ViewModel));
        public static DependencyProperty ToolTipProperty = DependencyProperty.Register("ToolTip", typeof(string), typeof(ViewModel));

        public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(ViewModel));

        /// <summary>
        /// Nullable bool; UpdateWallInstanceDimMode acts on it only when it is exactly true, so
        /// null behaves like false there.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(ViewModel));

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewModel));

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewModel));


        /// <summary>
        /// Both constructors start this as an empty collection.
        /// </summary>
        public static DependencyProperty ExportOptionSetsProperty = DependencyProperty.Register("ExportOptionSets", typeof(ObservableCollection<OptSet>), typeof(ViewModel));

        public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(ViewModel));

        public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(ViewModel));



        /// <summary>
        /// The interior, wall and opening dimension types are read as element ids from the view's
        /// storage in GetAutoDimSettings and resolved in the document; each stays null when its
        /// entity is missing or invalid.
        /// </summary>
        public static readonly DependencyProperty AutoDimInteriorTypeProperty = DependencyProperty.Register("AutoDimInteriorType", typeof(DimensionType), typeof(ViewModel));

        /// <summary>
        /// The interior, exterior opening and exterior wall hide-dimension models are replaced with
        /// new UnitViewModel instances on every GetAutoDimSettings call.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimHideDimsProperty = DependencyProperty.Register("IntAutoDimHideDims", typeof(ViewModels.UnitViewModel), typeof(ViewModel));

        /// <summary>
        /// Registered with a callback that copies the view-level wall mode onto the wall types in
        /// IntAutoDimWallTypes; both constructors start it as an EnumModel with value -1.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallModeProperty = DependencyProperty.Register("IntAutoDimWallMode", typeof(EnumModel), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimWallModeChanged));

        /// <summary>
        /// Wall types offered for per-type overrides; GetAutoDimSettings rebuilds this from the
        /// document and marks the view-level overrides it finds in storage.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallTypesProperty = DependencyProperty.Register("IntAutoDimWallTypes", typeof(ObservableCollection<WallTypeModel>), typeof(ViewModel));
        public static readonly DependencyProperty SelIntAutoDimWallTypeProperty = DependencyProperty.Register("SelIntAutoDimWallType", typeof(WallTypeModel), typeof(ViewModel));
        /// <summary>
        /// When true, the view-level mode replaces the mode of wall types that are checked only at
        /// project level, in OnIntAutoDimWallModeChanged here and, through view-group entries, in
        /// UpdateWallInstanceDimMode.
        /// </summary>
        public static readonly DependencyProperty IgnoreProjIntAutoDimWallTypesProperty = DependencyProperty.Register("IgnoreProjIntAutoDimWallTypes", typeof(bool), typeof(ViewModel));

        public static readonly DependencyProperty AutoDimWallTypeProperty = DependencyProperty.Register("AutoDimWallType", typeof(DimensionType), typeof(ViewModel));

        public static readonly DependencyProperty AutoDimOpeningTypeProperty = DependencyProperty.Register("AutoDimOpeningType", typeof(DimensionType), typeof(ViewModel));

        /// <summary>
        /// Created in GetAutoDimSettings only when a spacing entity or an exterior overall entity
        /// is valid on the view.
        /// </summary>
        public static DependencyProperty AutoDimSpacingProperty = DependencyProperty.Register("AutoDimSpacing", typeof(AutoDimSpacing), typeof(ViewModel));


        public static readonly DependencyProperty ExtOpgAutoDimHideDimsProperty = DependencyProperty.Register("ExtOpgAutoDimHideDims", typeof(ViewModels.UnitViewModel), typeof(ViewModel));

        public static readonly DependencyProperty ExtWallAutoDimHideDimsProperty = DependencyProperty.Register("ExtWallAutoDimHideDims", typeof(ViewModels.UnitViewModel), typeof(ViewModel));

        /// <summary>
        /// Each relocate flag has a callback that resets its factor strings to "1" when the flag
        /// becomes false.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateDimsProperty = DependencyProperty.Register("IntAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimRelocateDimsChanged));

        public static readonly DependencyProperty ExtOpgAutoDimRelocateDimsProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateDimsChanged));

        public static readonly DependencyProperty ExtWallAutoDimRelocateDimsProperty = DependencyProperty.Register("ExtWallAutoDimRelocateDims", typeof(bool), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateDimsChanged));

        /// <summary>
        /// Relocate factors are stored as strings and normalised by their change callbacks through
        /// GarbeRenDefaults.FormatStringToDecimal with 6 as the second argument.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("IntAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnIntAutoDimRelocateWidthFactorChanged));

        public static readonly DependencyProperty ExtOpgAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateWidthFactorChanged));

        public static readonly DependencyProperty ExtOpgAutoDimRelocateHeightFactorProperty = DependencyProperty.Register("ExtOpgAutoDimRelocateHeightFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtOpgAutoDimRelocateHeightFactorChanged));

        public static readonly DependencyProperty ExtWallAutoDimRelocateWidthFactorProperty = DependencyProperty.Register("ExtWallAutoDimRelocateWidthFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateWidthFactorChanged));

        public static readonly DependencyProperty ExtWallAutoDimRelocateHeightFactorProperty = DependencyProperty.Register("ExtWallAutoDimRelocateHeightFactor", typeof(string), typeof(ViewModel), new FrameworkPropertyMetadata(OnExtWallAutoDimRelocateHeightFactorChanged));


        public static readonly DependencyProperty ParentSheetProperty = DependencyProperty.Register("ParentSheet", typeof(ViewSheet), typeof(ViewModel));


        /// <summary>
        /// Both constructors set OptSetCode and SourceViewName to empty strings. FilterView reads
        /// its criteria from NewOptSet and NewSourceView and compares them with values stored on
        /// the candidate views, not with these two.
        /// </summary>
        public static readonly DependencyProperty OptSetCodeProperty = DependencyProperty.Register("OptSetCode", typeof(string), typeof(ViewModel));

        public static readonly DependencyProperty SourceViewNameProperty = DependencyProperty.Register("SourceViewName", typeof(string), typeof(ViewModel));

        /// <summary>
        /// NewOptSet and NewSourceView are the two filter inputs; changing either one reruns
        /// FilterView, which rebuilds FilteredViewList and may set NewView.
        /// </summary>
        public static readonly DependencyProperty NewOptSetProperty = DependencyProperty.Register("NewOptSet", typeof(OptSet), typeof(ViewModel), new FrameworkPropertyMetadata(OnNewOptSetChanged));

        public static readonly DependencyProperty NewSourceViewProperty = DependencyProperty.Register("NewSourceView", typeof(ViewModel), typeof(ViewModel), new FrameworkPropertyMetadata(OnNewSourceViewChanged));

        /// <summary>
        /// FilterView sets this only when exactly one view passes a filter in which both inputs are
        /// chosen and neither is the "*" wildcard; otherwise it keeps its earlier value.
        /// </summary>
        public static readonly DependencyProperty NewViewProperty = DependencyProperty.Register("NewView", typeof(View), typeof(ViewModel));


        /// <summary>
        /// FilterView iterates this list, so it must be assigned before NewOptSet or NewSourceView
        /// changes.
        /// </summary>
        public static readonly DependencyProperty FullAvailableViewListProperty = DependencyProperty.Register("FullAvailableViewList", typeof(ObservableCollection<View>), typeof(ViewModel));

        /// <summary>
        /// Replaced with a new collection on every FilterView run rather than cleared.
        /// </summary>
        public static readonly DependencyProperty FilteredViewListProperty = DependencyProperty.Register("FilteredViewList", typeof(ObservableCollection<View>), typeof(ViewModel));


        /// <summary>
        /// Both constructors set this to true.
        /// </summary>
        public static DependencyProperty IsNotRemovedProperty = DependencyProperty.Register("IsNotRemoved", typeof(bool), typeof(ViewModel));


        public static DependencyProperty IsPrimarySolveViewProperty = DependencyProperty.Register("IsPrimarySolveView", typeof(bool?), typeof(ViewModel));

        public static readonly DependencyProperty RevitLinksProperty = DependencyProperty.Register("RevitLinks", typeof(ObservableCollection<RevitLinkModel>), typeof(ViewModel));
        public static DependencyProperty BubblesProperty = DependencyProperty.Register("Bubbles", typeof(ObservableCollection<DetailBubbleModel>), typeof(ViewModel));



        /// <summary>
        /// While true, OnIntAutoDimWallModeChanged does not copy the mode to the wall types. The
        /// constructors and UpdateWallInstanceDimMode raise it around their own assignments.
        /// </summary>
        public bool IsLoading;

        /// <summary>
        /// GetAutoDimSettings builds its storage accessor from this view, and
        /// UpdateWallInstanceDimMode matches view-group entries by its id value, so both need it
        /// set.
        /// </summary>
        public View View
        {
            get
            {
                return (View)this.GetValue(ViewProperty);
            }
            set
            {
                this.SetValue(ViewProperty, value);
            }
        }


        public long ViewId
        {
            get
            {
                // A long property with no registered default reads 0 until a view id is assigned.
                return Conversions.ToLong(this.GetValue(ViewIdProperty));
            }
            set
            {
                this.SetValue(ViewIdProperty, value);
            }
        }


        public string ViewType
        {
            get
            {
                return Conversions.ToString(this.GetValue(ViewTypeProperty));
            }
            set
            {
                this.SetValue(ViewTypeProperty, value);
            }
        }


        public string ViewTitle
        {
            get
            {
                return Conversions.ToString(this.GetValue(ViewTitleProperty));
            }
            set
            {
                this.SetValue(ViewTitleProperty, value);
            }
        }

        public string ViewTypeAndTitle
        {
            get
            {
                return Conversions.ToString(this.GetValue(ViewTypeAndTitleProperty));
            }
            set
            {
                this.SetValue(ViewTypeAndTitleProperty, value);
            }
        }

        public string ToolTip
        {
            get
            {
                return Conversions.ToString(this.GetValue(ToolTipProperty));
            }
            set
            {
                this.SetValue(ToolTipProperty, value);
            }
        }


        public bool IsEnabled
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IsEnabledProperty));
            }
            set
            {
                this.SetValue(IsEnabledProperty, value);
            }
        }


        public bool? IsChecked
        {
            get
            {
                return (bool?)this.GetValue(IsCheckedProperty);
            }
            set
            {
                this.SetValue(IsCheckedProperty, value);
            }
        }


        public bool IsSelected
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IsSelectedProperty));
            }
            set
            {
                this.SetValue(IsSelectedProperty, value);
            }
        }


        public bool IsExpanded
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IsExpandedProperty));
            }
            set
            {
                this.SetValue(IsExpandedProperty, value);
            }
        }


        public ObservableCollection<OptSet> ExportOptionSets
        {
            get
            {
                return (ObservableCollection<OptSet>)this.GetValue(ExportOptionSetsProperty);
            }
            set
            {
                this.SetValue(ExportOptionSetsProperty, value);
            }
        }


        public bool ExportFBX
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(ExportFBXProperty));
            }
            set
            {
                this.SetValue(ExportFBXProperty, value);
            }
        }


        public bool ExportIFC
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(ExportIFCProperty));
            }
            set
            {
                this.SetValue(ExportIFCProperty, value);
            }
        }



        public DimensionType AutoDimInteriorType
        {
            get
            {
                return (DimensionType)this.GetValue(AutoDimInteriorTypeProperty);
            }
            set
            {
                this.SetValue(AutoDimInteriorTypeProperty, value);
            }
        }


        public ViewModels.UnitViewModel IntAutoDimHideDims
        {
            get
            {
                return (ViewModels.UnitViewModel)this.GetValue(IntAutoDimHideDimsProperty);
            }
            set
            {
                this.SetValue(IntAutoDimHideDimsProperty, value);
            }
        }



        public EnumModel IntAutoDimWallMode
        {
            get
            {
                return (EnumModel)this.GetValue(IntAutoDimWallModeProperty);
            }
            set
            {
                this.SetValue(IntAutoDimWallModeProperty, value);
            }
        }


        /// <summary>
        /// Runs after IntAutoDimWallMode changes. Outside loading, each wall type without a
        /// view-level override takes the new mode. A type with a project-level override is changed
        /// only when IgnoreProjIntAutoDimWallTypes is true. Example: with that flag false, a type
        /// checked only at project level keeps its own mode; with it true, the type takes the
        /// view's mode.
        /// </summary>
        private static void OnIntAutoDimWallModeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnIntAutoDimWallModeChanged)}");
            var vm = (ViewModel)d;
            if (!vm.IsLoading)
            {
                // Reached only when IsLoading is false. In both constructors the first mode
                // assignment happens while IsLoading is true and before IntAutoDimWallTypes is
                // assigned, so that assignment never reaches this loop.
                foreach (var wt in vm.IntAutoDimWallTypes)
                {
                    // A view-level override always wins. A project-level override wins only while
                    // project overrides are not ignored.
                    if (!wt.IsCheckedViewLevel)
                        if (!wt.IsCheckedProjectLevel || vm.IgnoreProjIntAutoDimWallTypes)
                            wt.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                }
            }
        }


        public ObservableCollection<WallTypeModel> IntAutoDimWallTypes
        {
            get
            {
                return (ObservableCollection<WallTypeModel>)this.GetValue(IntAutoDimWallTypesProperty);
            }
            set
            {
                this.SetValue(IntAutoDimWallTypesProperty, value);
            }
        }


        public WallTypeModel SelIntAutoDimWallType
        {
            get
            {
                return (WallTypeModel)this.GetValue(SelIntAutoDimWallTypeProperty);
            }
            set
            {
                this.SetValue(SelIntAutoDimWallTypeProperty, value);
            }
        }


        public bool IgnoreProjIntAutoDimWallTypes
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IgnoreProjIntAutoDimWallTypesProperty));
            }
            set
            {
                this.SetValue(IgnoreProjIntAutoDimWallTypesProperty, value);
            }
        }




        public DimensionType AutoDimWallType
        {
            get
            {
                return (DimensionType)this.GetValue(AutoDimWallTypeProperty);
            }
            set
            {
                this.SetValue(AutoDimWallTypeProperty, value);
            }
        }


        public DimensionType AutoDimOpeningType
        {
            get
            {
                return (DimensionType)this.GetValue(AutoDimOpeningTypeProperty);
            }
            set
            {
                this.SetValue(AutoDimOpeningTypeProperty, value);
            }
        }


        public AutoDimSpacing AutoDimSpacing
        {
            get
            {
                return (AutoDimSpacing)this.GetValue(AutoDimSpacingProperty);
            }
            set
            {
                this.SetValue(AutoDimSpacingProperty, value);
            }
        }



        public ViewModels.UnitViewModel ExtOpgAutoDimHideDims
        {
            get
            {
                return (ViewModels.UnitViewModel)this.GetValue(ExtOpgAutoDimHideDimsProperty);
            }
            set
            {
                this.SetValue(ExtOpgAutoDimHideDimsProperty, value);
            }
        }


        public ViewModels.UnitViewModel ExtWallAutoDimHideDims
        {
            get
            {
                return (ViewModels.UnitViewModel)this.GetValue(ExtWallAutoDimHideDimsProperty);
            }
            set
            {
                this.SetValue(ExtWallAutoDimHideDimsProperty, value);
            }
        }


        public bool IntAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IntAutoDimRelocateDimsProperty));
            }
            set
            {
                this.SetValue(IntAutoDimRelocateDimsProperty, value);
            }
        }


        /// <summary>
        /// Fires on any change of the flag. When the flag becomes false the width factor returns to
        /// "1", which in turn runs OnIntAutoDimRelocateWidthFactorChanged; turning it true leaves
        /// the factor unchanged.
        /// </summary>
        private static void OnIntAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var vm = (ViewModel)d;
            if (!vm.IntAutoDimRelocateDims)
                vm.IntAutoDimRelocateWidthFactor = "1";
        }


        public bool ExtOpgAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(ExtOpgAutoDimRelocateDimsProperty));
            }
            set
            {
                this.SetValue(ExtOpgAutoDimRelocateDimsProperty, value);
            }
        }


        /// <summary>
        /// Exterior opening version: when the flag becomes false, both width and height return to
        /// "1", and each write triggers its own formatting callback.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var vm = (ViewModel)d;
            if (!vm.ExtOpgAutoDimRelocateDims)
            {
                vm.ExtOpgAutoDimRelocateWidthFactor = "1";
                vm.ExtOpgAutoDimRelocateHeightFactor = "1";
            }
        }


        public bool ExtWallAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(ExtWallAutoDimRelocateDimsProperty));
            }
            set
            {
                this.SetValue(ExtWallAutoDimRelocateDimsProperty, value);
            }
        }


        /// <summary>
        /// Same reset as the exterior opening case, applied to the exterior wall width and height
        /// factors.
        /// </summary>
        private static void OnExtWallAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnExtWallAutoDimRelocateDimsChanged)}");
            var vm = (ViewModel)d;
            if (!vm.ExtWallAutoDimRelocateDims)
            {
                vm.ExtWallAutoDimRelocateWidthFactor = "1";
                vm.ExtWallAutoDimRelocateHeightFactor = "1";
            }
        }


        public string IntAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(this.GetValue(IntAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                this.SetValue(IntAutoDimRelocateWidthFactorProperty, value);
            }
        }


        /// <summary>
        /// Normalises the interior width factor after any change. IsUserClick is cleared before the
        /// formatted string is written back, so the nested callback raised by that write skips its
        /// body instead of recursing, and the flag is restored afterwards. If the formatted string
        /// equals the current value, WPF raises no nested callback at all.
        /// </summary>
        private static void OnIntAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnIntAutoDimRelocateWidthFactorChanged)}");
            var vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                // Whatever FormatStringToDecimal returns for the current text, with 6 as its
                // second argument, becomes the stored string.
                vm.IntAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.IntAutoDimRelocateWidthFactor, 6);
                vm.IsUserClick = true;
            }
        }



        public string ExtOpgAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(this.GetValue(ExtOpgAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                this.SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value);
            }
        }


        /// <summary>
        /// Same guarded re-format as the interior width factor, applied to the exterior opening
        /// width.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnExtOpgAutoDimRelocateWidthFactorChanged)}");
            var vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtOpgAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateWidthFactor, 6);
                vm.IsUserClick = true;
            }
        }


        public string ExtOpgAutoDimRelocateHeightFactor
        {
            get
            {
                return Conversions.ToString(this.GetValue(ExtOpgAutoDimRelocateHeightFactorProperty));
            }
            set
            {
                this.SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value);
            }
        }


        /// <summary>
        /// Same guarded re-format, applied to the exterior opening height.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnExtOpgAutoDimRelocateHeightFactorChanged)}");
            var vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtOpgAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateHeightFactor, 6);
                vm.IsUserClick = true;
            }
        }


        public string ExtWallAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(this.GetValue(ExtWallAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                this.SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value);
            }
        }


        /// <summary>
        /// Same guarded re-format, applied to the exterior wall width.
        /// </summary>
        private static void OnExtWallAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnExtWallAutoDimRelocateWidthFactorChanged)}");
            var vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtWallAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateWidthFactor, 6);
                vm.IsUserClick = true;
            }
        }


        public string ExtWallAutoDimRelocateHeightFactor
        {
            get
            {
                return Conversions.ToString(this.GetValue(ExtWallAutoDimRelocateHeightFactorProperty));
            }
            set
            {
                this.SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value);
            }
        }


        /// <summary>
        /// Same guarded re-format, applied to the exterior wall height.
        /// </summary>
        private static void OnExtWallAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnExtWallAutoDimRelocateHeightFactorChanged)}");
            var vm = (ViewModel)d;
            if (vm.IsUserClick)
            {
                vm.IsUserClick = false;
                vm.ExtWallAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateHeightFactor, 6);
                vm.IsUserClick = true;
            }
        }

        public ViewSheet ParentSheet
        {
            get
            {
                return (ViewSheet)this.GetValue(ParentSheetProperty);
            }
            set
            {
                this.SetValue(ParentSheetProperty, value);
            }
        }


        public string OptSetCode
        {
            get
            {
                return Conversions.ToString(this.GetValue(OptSetCodeProperty));
            }
            set
            {
                this.SetValue(OptSetCodeProperty, value);
            }
        }

        public string SourceViewName
        {
            get
            {
                return Conversions.ToString(this.GetValue(SourceViewNameProperty));
            }
            set
            {
                this.SetValue(SourceViewNameProperty, value);
            }
        }

        public OptSet NewOptSet
        {
            get
            {
                return (OptSet)this.GetValue(NewOptSetProperty);
            }
            set
            {
                this.SetValue(NewOptSetProperty, value);
            }
        }

        /// <summary>
        /// Any change to NewOptSet, including a change to null, re-filters the candidate views.
        /// </summary>
        private static void OnNewOptSetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnNewOptSetChanged)}");
            var vm = (ViewModel)d;
            FilterView(vm);
        }

        public ViewModel NewSourceView
        {
            get
            {
                return (ViewModel)this.GetValue(NewSourceViewProperty);
            }
            set
            {
                this.SetValue(NewSourceViewProperty, value);
            }
        }

        /// <summary>
        /// Same as OnNewOptSetChanged but for the source view choice; NewSourceView is another
        /// ViewModel, and its ViewTitle is the value that gets matched.
        /// </summary>
        private static void OnNewSourceViewChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(OnNewSourceViewChanged)}");
            var vm = (ViewModel)d;
            FilterView(vm);
        }

        public View NewView
        {
            get
            {
                return (View)this.GetValue(NewViewProperty);
            }
            set
            {
                this.SetValue(NewViewProperty, value);
            }
        }


        public ObservableCollection<View> FullAvailableViewList
        {
            get
            {
                return (ObservableCollection<View>)this.GetValue(FullAvailableViewListProperty);
            }
            set
            {
                this.SetValue(FullAvailableViewListProperty, value);
            }
        }

        public ObservableCollection<View> FilteredViewList
        {
            get
            {
                return (ObservableCollection<View>)this.GetValue(FilteredViewListProperty);
            }
            set
            {
                this.SetValue(FilteredViewListProperty, value);
            }
        }

        /// <summary>
        /// Rebuilds FilteredViewList from FullAvailableViewList. Each view's stored option set code
        /// and source view name are compared with NewOptSet.Code and NewSourceView.ViewTitle, and
        /// when both inputs are chosen, "*" in either one matches anything. With only one input
        /// chosen, only that value is compared; with none chosen, every view passes. An error on
        /// one view is logged and that view is skipped, while the remaining views are still
        /// checked.
        /// </summary>
        private static void FilterView(ViewModel vm)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(FilterView)}");
            // The new collection is assigned before it is filled, so bound controls first see the
            // replacement and then one add notification per matching view.
            vm.FilteredViewList = new ObservableCollection<View>();
            foreach (View view in vm.FullAvailableViewList)
            {
                // Reads the view's master-set entity, whose OptionSetCode and SourceViewName
                // fields are compared below.
                var ielemDao = ElementDaoFactory.Create(view);
                var ientityDao = ielemDao.GetEntity(SchemaProvider.MasterSetDataSchema());
                try
                {
                    // Views without a valid entity are compared as if both stored values were
                    // empty strings.
                    string viewOptSetCode = "";
                    string viewSourceViewName = "";
                    if (ientityDao.IsValid())
                    {
                        viewOptSetCode = ientityDao.Get<string>("OptionSetCode");
                        viewSourceViewName = ientityDao.Get<string>("SourceViewName");
                    }
                    string currentOptSetCode = "";
                    string currentSourceViewName = "";
                    // A null NewOptSet makes this line throw; the warning is logged, the code
                    // stays empty, and the null checks below decide the outcome.
                    try
                    {
                        currentOptSetCode = vm.NewOptSet.Code;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    try
                    {
                        currentSourceViewName = vm.NewSourceView.ViewTitle;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    // With both inputs chosen, a view passes on an exact match of both values, or
                    // when one input is "*" and the other matches; both inputs "*" accepts every
                    // view. Example: code "*" with source title "Level 1" accepts any view whose
                    // stored SourceViewName is "Level 1", whatever its option set.
                    if (vm.NewOptSet is not null && vm.NewSourceView is not null)
                    {
                        // CompareTo is a culture-sensitive comparison, while the wildcard branches
                        // use Operators.CompareString with binary comparison.
                        if (currentOptSetCode.CompareTo(viewOptSetCode) == 0 && currentSourceViewName.CompareTo(viewSourceViewName) == 0)
                            vm.FilteredViewList.Add(view);
                        // Everything is wild card
                        else if (Operators.CompareString(currentOptSetCode, "*", false) == 0 && Operators.CompareString(currentSourceViewName, "*", false) == 0)
                            vm.FilteredViewList.Add(view);
                        else if (Operators.CompareString(currentOptSetCode, "*", false) == 0 && Operators.CompareString(currentSourceViewName, viewSourceViewName, false) == 0)
                            vm.FilteredViewList.Add(view);
                        else if (Operators.CompareString(currentOptSetCode, viewOptSetCode, false) == 0 && Operators.CompareString(currentSourceViewName, "*", false) == 0)
                            vm.FilteredViewList.Add(view);
                    }
                    else if (vm.NewOptSet is null && vm.NewSourceView is not null)
                    {
                        // Only the source view is chosen. Here "*" has no wildcard meaning, so it
                        // matches only views whose stored name is literally "*".
                        if (currentSourceViewName.CompareTo(viewSourceViewName) == 0)
                            vm.FilteredViewList.Add(view);
                    }
                    else if (vm.NewOptSet is not null && vm.NewSourceView is null)
                    {
                        // Only the option set is chosen; "*" is again compared literally in this
                        // branch.
                        if (currentOptSetCode.CompareTo(viewOptSetCode) == 0)
                            vm.FilteredViewList.Add(view);

                    }
                    else
                    {
                        // Neither input is chosen, so every view in the full list passes,
                        // including views with no stored data.
                        vm.FilteredViewList.Add(view);
                    }


                }
                catch (Exception ex)
                {
                    // Catches a failure while reading or comparing one view, such as a null code
                    // reaching CompareTo; that view is then left out of the list.
                    Logger.LogWarning(ex);
                }
            }

            // Auto-selects the single result only for a fully specific filter. With a wildcard, a
            // missing input, or zero or several results, NewView keeps its earlier value.
            if (vm.FilteredViewList.Count == 1 && vm.NewOptSet is not null && vm.NewSourceView is not null && Operators.CompareString(vm.NewOptSet.Code, "*", false) != 0 && Operators.CompareString(vm.NewSourceView.ViewTitle, "*", false) != 0)
                vm.NewView = vm.FilteredViewList[0];
        }

        public bool IsNotRemoved
        {
            get
            {
                return Conversions.ToBoolean(this.GetValue(IsNotRemovedProperty));
            }
            set
            {
                this.SetValue(IsNotRemovedProperty, value);
            }
        }

        public bool? IsPrimarySolveView
        {
            get
            {
                return (bool?)this.GetValue(IsPrimarySolveViewProperty);
            }
            set
            {
                this.SetValue(IsPrimarySolveViewProperty, value);
            }
        }

        public ObservableCollection<RevitLinkModel> RevitLinks
        {
            get
            {
                return (ObservableCollection<RevitLinkModel>)this.GetValue(RevitLinksProperty);
            }
            set
            {
                this.SetValue(RevitLinksProperty, value);
            }
        }

        public ObservableCollection<DetailBubbleModel> Bubbles
        {
            get
            {
                return (ObservableCollection<DetailBubbleModel>)this.GetValue(BubblesProperty);
            }
            set
            {
                this.SetValue(BubblesProperty, value);
            }
        }

        /// <summary>
        /// Loads the settings including the document XML that AutoDimSpacing receives.
        /// </summary>
        public void GetAutoDimSettings(Document doc)
        {
            GetAutoDimSettings(doc, false);
        }


        /// <summary>
        /// Replaces this view model's auto-dimension settings with those stored on View. Each
        /// schema is looked up as an entity on the view, and a property is set only when its entity
        /// is valid, so missing entities leave earlier values or constructor defaults in place.
        /// View must be set before the call. The three hide-dimension models are always recreated,
        /// so their earlier values are lost even when no entity exists.
        /// </summary>
        public void GetAutoDimSettings(Document doc, bool skipGetGarbeRenXml)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(GetAutoDimSettings)}");
            string garbeRenXML = string.Empty;
            // With skipGetGarbeRenXml set, the document XML is not read, and AutoDimSpacing
            // receives string.Empty.
            if (!skipGetGarbeRenXml)
                garbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
            ExtOpgAutoDimHideDims = new ViewModels.UnitViewModel(doc);
            ExtWallAutoDimHideDims = new ViewModels.UnitViewModel(doc);
            IntAutoDimHideDims = new ViewModels.UnitViewModel(doc);
            var viewIElemDao = ElementDaoFactory.Create(View);
            var intTypeSchema = SchemaProvider.AutoDimIntTypeSchema();
            var openingTypeSchema = SchemaProvider.AutoDimOpeningTypeSchema();
            var wallTypeSchema = SchemaProvider.AutoDimWallTypeSchema();
            var spacingSchema = SchemaProvider.AutoDimSpacingSchema();
            var extOverallSchema = SchemaProvider.ExtAutoDimHideOverallSchema();
            var intHideDimsSchema = SchemaProvider.IntAutoDimHideDimensionsSchema();
            var extOpgHideDimsSchema = SchemaProvider.ExtOpgAutoDimHideDimensionsSchema();
            var extWallHideDimsSchema = SchemaProvider.ExtWallAutoDimHideDimensionsSchema();
            var intRelocateDimsSchema = SchemaProvider.IntAutoDimRelocateDimensionsSchema();
            var extOpgRelocateDimsSchema = SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema();
            var extWallRelocateDimsSchema = SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema();
            var intWallModeSchema = SchemaProvider.IntAutoDimWallModeSchema();
            var intWallTypeOverridesSchema = SchemaProvider.IntAutoDimWallTypeOverridesSchema();
            var intWallTypeOverrideSchema = SchemaProvider.IntAutoDimWallTypeOverrideSchema();
            var intTypeIentity = viewIElemDao.GetEntity(intTypeSchema);
            var openingTypeIentity = viewIElemDao.GetEntity(openingTypeSchema);
            var wallTypeIentity = viewIElemDao.GetEntity(wallTypeSchema);
            var spacingIentity = viewIElemDao.GetEntity(spacingSchema);
            var extOverallIentity = viewIElemDao.GetEntity(extOverallSchema);
            var intHideDimsIentity = viewIElemDao.GetEntity(intHideDimsSchema);
            var extOpgHideDimsIentity = viewIElemDao.GetEntity(extOpgHideDimsSchema);
            var extWallHideDimsIentity = viewIElemDao.GetEntity(extWallHideDimsSchema);
            var intRelocateDimsIentity = viewIElemDao.GetEntity(intRelocateDimsSchema);
            var extOpgRelocateDimsIentity = viewIElemDao.GetEntity(extOpgRelocateDimsSchema);
            var extWallRelocateDimsIentity = viewIElemDao.GetEntity(extWallRelocateDimsSchema);
            var intWallModeIentity = viewIElemDao.GetEntity(intWallModeSchema);
            var intWallTypeOverridesIentity = viewIElemDao.GetEntity(intWallTypeOverridesSchema);
            // The element id in field Value is resolved in doc, and the result is cast to
            // DimensionType.
            if (intTypeIentity.IsValid()) AutoDimInteriorType = (DimensionType)doc.GetElement(intTypeIentity.Get<ElementId>(FieldFactory.CreateField(intTypeSchema, "Value")));
            if (openingTypeIentity.IsValid()) AutoDimOpeningType = (DimensionType)doc.GetElement(openingTypeIentity.Get<ElementId>(FieldFactory.CreateField(openingTypeSchema, "Value")));
            if (wallTypeIentity.IsValid()) AutoDimWallType = (DimensionType)doc.GetElement(wallTypeIentity.Get<ElementId>(FieldFactory.CreateField(wallTypeSchema, "Value")));
            // Hide-dimension values are stored as inch strings and converted to display text for
            // the document's display unit system, with millimeters passed as the unit argument.
            if (intHideDimsIentity.IsValid()) IntAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(intHideDimsIentity.Get<string>(FieldFactory.CreateField(intHideDimsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            if (intHideDimsIentity.IsValid()) IntAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(intHideDimsIentity.Get<string>(FieldFactory.CreateField(intHideDimsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            if (extOpgHideDimsIentity.IsValid()) ExtOpgAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(extOpgHideDimsIentity.Get<string>(FieldFactory.CreateField(extOpgHideDimsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            if (extWallHideDimsIentity.IsValid()) ExtWallAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(extWallHideDimsIentity.Get<string>(FieldFactory.CreateField(extWallHideDimsSchema, "Value")), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            // A valid relocate entity is what switches relocation on. The stored string becomes
            // the width factor, which then passes through the formatting callback.
            if (intRelocateDimsIentity.IsValid())
            {
                IntAutoDimRelocateDims = true;
                IntAutoDimRelocateWidthFactor = intRelocateDimsIentity.Get<string>(FieldFactory.CreateField(intRelocateDimsSchema, "Value"));
            }
            if (extOpgRelocateDimsIentity.IsValid())
            {
                ExtOpgAutoDimRelocateDims = true;
                try
                {
                    // Exterior values are stored as "width,height"; for example, "1.5, 2" gives
                    // width "1.5" and height "2" after trimming. A value with no comma fails on
                    // index 1 after the width is already set, so the warning is logged and the
                    // height keeps its previous value.
                    var widthHeight = extOpgRelocateDimsIentity.Get<string>(FieldFactory.CreateField(extOpgRelocateDimsSchema, "Value")).Split(",");
                    // Trim(',') followed by Trim() strips stray commas and surrounding whitespace
                    // from each part.
                    ExtOpgAutoDimRelocateWidthFactor = widthHeight[0].Trim(',').Trim();
                    ExtOpgAutoDimRelocateHeightFactor = widthHeight[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
            if (extWallRelocateDimsIentity.IsValid())
            {
                ExtWallAutoDimRelocateDims = true;
                try
                {
                    var widthHeight = extWallRelocateDimsIentity.Get<string>(FieldFactory.CreateField(extWallRelocateDimsSchema, "Value")).Split(",");
                    ExtWallAutoDimRelocateWidthFactor = widthHeight[0].Trim(',').Trim();
                    ExtWallAutoDimRelocateHeightFactor = widthHeight[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            if (intWallModeIentity.IsValid())
            {
                // The stored int is cast to the IntAutoDimWallMode enum so its name can label the
                // EnumModel.
                var wallMode = (IntAutoDimWallMode)intWallModeIentity.Get<int>(FieldFactory.CreateField(intWallModeSchema, "Value"));
                // This assignment runs the wall-mode change callback. At this point
                // IntAutoDimWallTypes still refers to the collection held before this call,
                // because it is rebuilt further down.
                this.IntAutoDimWallMode = new EnumModel(wallMode.ToString(), (int)wallMode);
            }

            // A valid entity of either kind is enough to build the spacing settings.
            if (spacingIentity.IsValid() || extOverallIentity.IsValid())
                AutoDimSpacing = new AutoDimSpacing(View, garbeRenXML, doc);
            // Rebuilt from the document on every call, which drops any override flags set on the
            // previous collection.
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>(SettingTools.GetWallTypes(doc));
            if (intWallTypeOverridesIentity.IsValid())
            {
                // The flag is read through a field object created from the schema, while the
                // nested override list and its subentities are read by field name.
                IgnoreProjIntAutoDimWallTypes = intWallTypeOverridesIentity.Get<Boolean>(FieldFactory.CreateField(intWallTypeOverridesSchema, "IgnoreProjectWallTypeOverrides"));
                // Each override subentity carries a WallTypeId and an int Value. The first wall
                // type with the same id value is marked as a view-level override, and ids not
                // found among the document's wall types are skipped.
                foreach (var intdim in intWallTypeOverridesIentity.Get<IList<Entity>>("WallTypeOverrides"))
                {
                    ElementId wallTypeId = intdim.Get<ElementId>("WallTypeId");
                    int val = intdim.Get<int>("Value");
                    foreach (var wallType in IntAutoDimWallTypes)
                    {
                        if (wallType.WallType.Id.Value == wallTypeId.Value)
                        {
                            wallType.IsCheckedViewLevel = true;
                            // The EnumModel gets an empty name; only the numeric mode value is
                            // carried.
                            wallType.IntAutoDimWallMode = new EnumModel("", val);
                            break;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Works out which interior wall mode applies to one wall in this view and selects the
        /// matching entry of IntAutoDimWallModes. From lowest to highest precedence:
        /// ProjIntAutoDimWallMode, then a project-level wall type override, then the view-group
        /// entry for this view. If this view model is itself checked, all of that is skipped and
        /// its own IntAutoDimWallMode is used. elem must be a Wall, or the cast throws.
        /// </summary>
        public void UpdateWallInstanceDimMode(Element elem, IntAutoDimWallMode ProjIntAutoDimWallMode, List<WallTypeModel> ProjIntAutoDimWallTypes, List<ViewGroup> IntAutoDimViewGroups, List<EnumModel> IntAutoDimWallModes)
        {
            Logger.LogDebug($"{nameof(ViewModel)}.{nameof(UpdateWallInstanceDimMode)}");
            var wall = (Wall)elem;
            var wallDimMode = ProjIntAutoDimWallMode;

            // IsChecked must be exactly true; false and null both fall through to the project and
            // view-group rules.
            if (IsChecked == true)
                wallDimMode = (IntAutoDimWallMode)this.IntAutoDimWallMode.Value;
            else
            {
                // Only the first project wall type with this wall's type id is considered, and its
                // mode applies only if that type is checked at project level.
                foreach (var wt in ProjIntAutoDimWallTypes)
                {
                    if (wt.WallType.Id.Value == wall.WallType.Id.Value)
                    {
                        if (wt.IsCheckedProjectLevel)
                            wallDimMode = (IntAutoDimWallMode)wt.IntAutoDimWallMode.Value;
                        break;
                    }
                }

                // The break after a matching view leaves only the inner loop, so later groups are
                // still scanned. If this view appears in several groups, the last checked entry
                // that sets a mode decides.
                foreach (var vg in IntAutoDimViewGroups)
                {
                    foreach (var v in vg.Views)
                    {
                        if (v.View.Id.Value == View.Id.Value)
                        {
                            if (v.IsChecked == true)
                            {
                                foreach (var wt in v.IntAutoDimWallTypes)
                                {
                                    if (wt.WallType.Id.Value == wall.WallType.Id.Value)
                                    {
                                        // Example: a project type override gives mode B. In a
                                        // checked view entry, the same type without a view-level
                                        // override keeps B while IgnoreProjIntAutoDimWallTypes is
                                        // false; it takes the entry's own mode when that flag is
                                        // true or when the type has no project-level override.
                                        if (wt.IsCheckedViewLevel)
                                            wallDimMode = (IntAutoDimWallMode)wt.IntAutoDimWallMode.Value;
                                        else
                                        {
                                            if (!wt.IsCheckedProjectLevel || v.IgnoreProjIntAutoDimWallTypes)
                                                wallDimMode = (IntAutoDimWallMode)v.IntAutoDimWallMode.Value;
                                        }
                                        break;
                                    }
                                }
                            }
                            break;
                        }
                    }
                }
            }

            // The resolved enum value is matched against the offered modes by number; if none
            // matches, IntAutoDimWallMode is left unchanged.
            foreach (var dimMode in IntAutoDimWallModes)
            {
                if (dimMode.Value == (int)wallDimMode)
                {
                    // IsLoading is raised around the assignment so the change callback does not
                    // push this per-wall result onto the view's wall types.
                    IsLoading = true;
                    this.IntAutoDimWallMode = dimMode;
                    IsLoading = false;
                    break;
                }
            }
        }

        /// <summary>
        /// True outside the factor callbacks. Each factor callback clears it while writing its
        /// formatted value back, so the re-entrant call does nothing.
        /// </summary>
        private bool IsUserClick;

        /// <summary>
        /// Builds a view model without a View: View, ViewId and Bubbles keep their defaults, so
        /// GetAutoDimSettings and UpdateWallInstanceDimMode need View assigned first.
        /// </summary>
        public ViewModel()
        {
            IsLoading = false;
            IsUserClick = true;
            // IsLoading stays true for the rest of construction, so the initial wall-mode
            // assignment skips the loop in OnIntAutoDimWallModeChanged.
            IsLoading = true;
            IsEnabled = true;
            IsChecked = false;
            SourceViewName = "";
            OptSetCode = "";
            ViewType = "";
            ViewTitle = "";
            ViewTypeAndTitle = "";
            this.IntAutoDimWallMode = new EnumModel("", -1);
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>();
            // Setting each factor to "1" is a change from the null default, so each factor's
            // formatting callback runs once here with IsUserClick already true.
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";
            ExportOptionSets = new ObservableCollection<GarbeRen.Common.Models.OptSet>();
            IsNotRemoved = true;
            RevitLinks = new ObservableCollection<RevitLinkModel>();
            IsLoading = false;
        }

        /// <summary>
        /// Builds the view model for a Revit view: it takes the type text, id and title labels from
        /// the view, then applies the same defaults as the parameterless constructor.
        /// </summary>
        public ViewModel(View v)
        {
            IsLoading = false;
            IsUserClick = true;
            IsLoading = true;
            // The string value of the VIEW_TYPE parameter, not the enum, fills ViewType.
            ViewType = v.get_Parameter(BuiltInParameter.VIEW_TYPE).AsString();
            View = v;
            ViewId = v.Id.Value;
            // Sheets get their number in front of the name; for example, sheet "A101" named "Plan"
            // becomes "A101 - Plan". Other views use the name alone.
            if (v.ViewType == Autodesk.Revit.DB.ViewType.DrawingSheet)
            {
                ViewTitle = ((ViewSheet)v).SheetNumber + " - " + v.Name;
            }
            else
            {
                ViewTitle = v.Name;
            }

            // Example: type "Floor Plan" and title "Level 1" give "Floor Plan: Level 1".
            ViewTypeAndTitle = ViewType + ": " + ViewTitle;
            SourceViewName = "";
            OptSetCode = "";
            this.IntAutoDimWallMode = new EnumModel("", -1);
            IntAutoDimWallTypes = new ObservableCollection<WallTypeModel>();
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";
            IsEnabled = true;
            IsChecked = false;
            ExportOptionSets = new ObservableCollection<GarbeRen.Common.Models.OptSet>();
            IsNotRemoved = true;
            RevitLinks = new ObservableCollection<RevitLinkModel>();
            IsLoading = false;
            // Only this constructor creates Bubbles, after loading ends; the parameterless
            // constructor leaves it null.
            Bubbles = new ObservableCollection<DetailBubbleModel>();
        }
    }
}
