/*
 * Backs a WPF settings dialog for automatic dimensioning in a Revit document, and binds to its own
 * dependency properties through DataContext = this. Window-level values act as defaults: checking
 * an exterior or interior view copies them into that view's ViewModel, and unchecking clears them.
 * Interior wall-type modes are resolved in three layers. A view-level override wins first, then a
 * project-level row in ProjIntAutoDimWallTypes unless the view ignores project settings, then the
 * view's own mode. The click handlers, override commands and drop-down handler each re-run this
 * resolution for the rows they touch. Factor strings are reformatted under the IsUserClick flag,
 * and OK is refused while a hide-overall option rule fails validation.
 */
#nullable disable
#pragma warning disable RCS1163 // Unused parameter.
#pragma warning disable IDE0060

using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ComboBox = System.Windows.Controls.ComboBox;

namespace GarbeRen.Revit.Views
{
    public partial class AutoDimSettings : Window
    {
        /// <summary>
        /// Path from GarbeRenDefaults.GetGarbeRenXML for the document. It is passed to each OptRule
        /// built in OkCommand_CanExecute and to each AutoDimSpacing created when an exterior view
        /// is checked.
        /// </summary>
        public string lspecFile;

        /// <summary>
        /// Revit document, set once in the constructor. It is used for the family lookup and load,
        /// and as the document for the fresh UnitViewModel objects that clear a view's
        /// hide-dimension values.
        /// </summary>
        private Document doc;

        #region Main dialog

        /// <summary>
        /// Bound tooltip text for the hide-dimensions inputs. The constructor copies
        /// ExtOpgAutoDimHideDims.Hint into it once, so later changes to that Hint do not reach it.
        /// </summary>
        public static readonly DependencyProperty HideDimensionsTooltipProperty =
            DependencyProperty.Register(
                "HideDimensionsTooltip",
                typeof(string),
                typeof(AutoDimSettings)
            );

        /// <summary>
        /// These wrappers only forward to GetValue and SetValue. WPF bindings write through
        /// SetValue directly, so logic added to a setter would not run for bound changes; it
        /// belongs in a PropertyChangedCallback, as the factor properties below do.
        /// </summary>
        public string HideDimensionsTooltip
        {
            get { return Conversions.ToString(GetValue(HideDimensionsTooltipProperty)); }
            set { SetValue(HideDimensionsTooltipProperty, value); }
        }

        public static readonly DependencyProperty WidthFactorTooltipProperty =
            DependencyProperty.Register(
                "WidthFactorTooltip",
                typeof(string),
                typeof(AutoDimSettings)
            );

        public string WidthFactorTooltip
        {
            get { return Conversions.ToString(GetValue(WidthFactorTooltipProperty)); }
            set { SetValue(WidthFactorTooltipProperty, value); }
        }

        public static readonly DependencyProperty HeightFactorTooltipProperty =
            DependencyProperty.Register(
                "HeightFactorTooltip",
                typeof(string),
                typeof(AutoDimSettings)
            );

        public string HeightFactorTooltip
        {
            get { return Conversions.ToString(GetValue(HeightFactorTooltipProperty)); }
            set { SetValue(HeightFactorTooltipProperty, value); }
        }

        /// <summary>
        /// OkCommand_CanExecute overwrites this on each evaluation: with a side-specific message
        /// when a rule fails, and with an empty string when all pass.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register(
                "ErrorMessage",
                typeof(string),
                typeof(AutoDimSettings)
            );

        public string ErrorMessage
        {
            get { return Conversions.ToString(GetValue(ErrorMessageProperty)); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        /// <summary>
        /// The constructor sets this true, and nothing else in this class changes it.
        /// </summary>
        public static readonly DependencyProperty IsProjectInfoEditableProperty =
            DependencyProperty.Register(
                "IsProjectInfoEditable",
                typeof(bool),
                typeof(AutoDimSettings)
            );

        public bool IsProjectInfoEditable
        {
            get { return Conversions.ToBoolean(GetValue(IsProjectInfoEditableProperty)); }
            set { SetValue(IsProjectInfoEditableProperty, value); }
        }

        /// <summary>
        /// Choices for the line-style selections. The constructor creates it empty and nothing in
        /// this class adds to it.
        /// </summary>
        public static readonly DependencyProperty LineStylesProperty =
        DependencyProperty.Register(
            "LineStyles",
            typeof(ObservableCollection<Element>),
            typeof(AutoDimSettings)
        );

        public ObservableCollection<Element> LineStyles
        {
            get { return (ObservableCollection<Element>)GetValue(LineStylesProperty); }
            set { SetValue(LineStylesProperty, value); }
        }

        public static readonly DependencyProperty IntAutoDimReferenceLineStyleProperty =
        DependencyProperty.Register(
            "IntAutoDimReferenceLineStyle",
            typeof(Element),
            typeof(AutoDimSettings)
        );

        public Element IntAutoDimReferenceLineStyle
        {
            get { return (Element)GetValue(IntAutoDimReferenceLineStyleProperty); }
            set { SetValue(IntAutoDimReferenceLineStyleProperty, value); }
        }

        public static readonly DependencyProperty IntAutoDimOffsetLineStyleProperty =
        DependencyProperty.Register(
            "IntAutoDimOffsetLineStyle",
            typeof(Element),
            typeof(AutoDimSettings)
        );

        public Element IntAutoDimOffsetLineStyle
        {
            get { return (Element)GetValue(IntAutoDimOffsetLineStyleProperty); }
            set { SetValue(IntAutoDimOffsetLineStyleProperty, value); }
        }

        /// <summary>
        /// Window-level interior hide-dimension value. IntAutoDimViewClickCommand_Execute copies
        /// its string and double into a new UnitViewModel for each checked interior view, so a view
        /// never holds this instance.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimHideDimsProperty =
            DependencyProperty.Register(
                "IntAutoDimHideDims",
                typeof(UnitViewModel),
                typeof(AutoDimSettings)
            );

        public UnitViewModel IntAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(IntAutoDimHideDimsProperty); }
            set { SetValue(IntAutoDimHideDimsProperty, value); }
        }

        /// <summary>
        /// Exterior opening counterpart, copied the same way by ExtAutoDimViewClickCommand_Execute.
        /// Its Hint also supplies HideDimensionsTooltip.
        /// </summary>
        public static readonly DependencyProperty ExtOpgAutoDimHideDimsProperty =
            DependencyProperty.Register(
                "ExtOpgAutoDimHideDims",
                typeof(UnitViewModel),
                typeof(AutoDimSettings)
            );

        public UnitViewModel ExtOpgAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(ExtOpgAutoDimHideDimsProperty); }
            set { SetValue(ExtOpgAutoDimHideDimsProperty, value); }
        }

        public static readonly DependencyProperty ExtWallAutoDimHideDimsProperty =
            DependencyProperty.Register(
                "ExtWallAutoDimHideDims",
                typeof(UnitViewModel),
                typeof(AutoDimSettings)
            );

        public UnitViewModel ExtWallAutoDimHideDims
        {
            get { return (UnitViewModel)GetValue(ExtWallAutoDimHideDimsProperty); }
            set { SetValue(ExtWallAutoDimHideDimsProperty, value); }
        }

        /// <summary>
        /// Interior relocation switch. Its callback resets the width factor when the switch is
        /// turned off.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateDimsProperty =
            DependencyProperty.Register(
                "IntAutoDimRelocateDims",
                typeof(bool),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnIntAutoDimRelocateDimsChanged))
            );

        public bool IntAutoDimRelocateDims
        {
            get { return Conversions.ToBoolean(GetValue(IntAutoDimRelocateDimsProperty)); }
            set { SetValue(IntAutoDimRelocateDimsProperty, value); }
        }

        /// <summary>
        /// Runs on every change of the switch. Turning relocation off puts the factor back to "1",
        /// and that assignment goes through OnIntAutoDimRelocateWidthFactorChanged and is
        /// reformatted. Turning it on leaves the factor as it was.
        /// </summary>
        private static void OnIntAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AutoDimSettings window = (AutoDimSettings)d;

            if (!window.IntAutoDimRelocateDims)
                window.IntAutoDimRelocateWidthFactor = "1";
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateDimsProperty =
            DependencyProperty.Register(
                "ExtOpgAutoDimRelocateDims",
                typeof(bool),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateDimsChanged))
            );

        public bool ExtOpgAutoDimRelocateDims
        {
            get { return Conversions.ToBoolean(GetValue(ExtOpgAutoDimRelocateDimsProperty)); }
            set { SetValue(ExtOpgAutoDimRelocateDimsProperty, value); }
        }

        /// <summary>
        /// Same rule as the interior callback, but for both factors: turning exterior opening
        /// relocation off resets width and height to "1", and each assignment triggers its own
        /// formatting callback.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AutoDimSettings window = (AutoDimSettings)d;

            if (!window.ExtOpgAutoDimRelocateDims)
            {
                window.ExtOpgAutoDimRelocateWidthFactor = "1";
                window.ExtOpgAutoDimRelocateHeightFactor = "1";
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateDimsProperty =
            DependencyProperty.Register(
                "ExtWallAutoDimRelocateDims",
                typeof(bool),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateDimsChanged))
            );

        public bool ExtWallAutoDimRelocateDims
        {
            get { return Conversions.ToBoolean(GetValue(ExtWallAutoDimRelocateDimsProperty)); }
            set { SetValue(ExtWallAutoDimRelocateDimsProperty, value); }
        }

        /// <summary>
        /// Exterior wall version of the same reset. Both wall factors return to "1" when relocation
        /// is switched off.
        /// </summary>
        private static void OnExtWallAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AutoDimSettings window = (AutoDimSettings)d;

            if (!window.ExtWallAutoDimRelocateDims)
            {
                window.ExtWallAutoDimRelocateWidthFactor = "1";
                window.ExtWallAutoDimRelocateHeightFactor = "1";
            }

        }

        /// <summary>
        /// Stored as text. Its change callback rewrites the value through
        /// GarbeRenDefaults.FormatStringToDecimal, with 6 as the second argument.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateWidthFactorProperty =
            DependencyProperty.Register(
                "IntAutoDimRelocateWidthFactor",
                typeof(string),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnIntAutoDimRelocateWidthFactorChanged))
            );

        public string IntAutoDimRelocateWidthFactor
        {
            get { return Conversions.ToString(GetValue(IntAutoDimRelocateWidthFactorProperty)); }
            set { SetValue(IntAutoDimRelocateWidthFactorProperty, value); }
        }

        /// <summary>
        /// The callback writes to the property it watches, which raises this callback again.
        /// Clearing IsUserClick before the write makes the nested call skip its body, and restoring
        /// it afterwards re-arms formatting for the next edit. If the formatted string equals the
        /// current one, WPF raises no nested change at all.
        /// </summary>
        private static void OnIntAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AutoDimSettings window = (AutoDimSettings)d;

            if (window.IsUserClick)
            {
                window.IsUserClick = false;
                window.IntAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(window.IntAutoDimRelocateWidthFactor, 6);
                window.IsUserClick = true;
            }
        }

        /// <summary>
        /// Exterior opening width factor, normalised by the same guarded callback pattern as the
        /// interior one.
        /// </summary>
        public static readonly DependencyProperty ExtOpgAutoDimRelocateWidthFactorProperty =
            DependencyProperty.Register(
                "ExtOpgAutoDimRelocateWidthFactor",
                typeof(string),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateWidthFactorChanged))
            );

        public string ExtOpgAutoDimRelocateWidthFactor
        {
            get { return Conversions.ToString(GetValue(ExtOpgAutoDimRelocateWidthFactorProperty)); }
            set { SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value); }
        }

        /// <summary>
        /// Same guard and formatting as OnIntAutoDimRelocateWidthFactorChanged, applied to the
        /// exterior opening width factor.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            AutoDimSettings window = (AutoDimSettings)d;

            if (window.IsUserClick)
            {
                window.IsUserClick = false;
                window.ExtOpgAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(window.ExtOpgAutoDimRelocateWidthFactor, 6);
                window.IsUserClick = true;
            }
        }

        /// <summary>
        /// Exterior opening height factor. Like the width factors, it starts at "1" in the
        /// constructor and is reset to "1" when opening relocation is turned off.
        /// </summary>
        public static readonly DependencyProperty ExtOpgAutoDimRelocateHeightFactorProperty =
            DependencyProperty.Register(
                "ExtOpgAutoDimRelocateHeightFactor",
                typeof(string),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateHeightFactorChanged))
            );

        public string ExtOpgAutoDimRelocateHeightFactor
        {
            get { return Conversions.ToString(GetValue(ExtOpgAutoDimRelocateHeightFactorProperty)); }
            set { SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value); }
        }

        private static void OnExtOpgAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Debug trace of the handler name. MethodBase.GetCurrentMethod returns the running
            // method, so the log reads AutoDimSettings followed by this callback's name; the other
            // handlers log the same way.
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");


            AutoDimSettings window = (AutoDimSettings)d;

            if (window.IsUserClick)
            {
                window.IsUserClick = false;
                window.ExtOpgAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(window.ExtOpgAutoDimRelocateHeightFactor, 6);

                window.IsUserClick = true;
            }
        }

        /// <summary>
        /// Exterior wall width factor, formatted by its callback under the IsUserClick guard.
        /// </summary>
        public static readonly DependencyProperty ExtWallAutoDimRelocateWidthFactorProperty =
            DependencyProperty.Register(
                "ExtWallAutoDimRelocateWidthFactor",
                typeof(string),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateWidthFactorChanged))
            );

        public string ExtWallAutoDimRelocateWidthFactor
        {
            get { return Conversions.ToString(GetValue(ExtWallAutoDimRelocateWidthFactorProperty)); }
            set { SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value); }
        }

        private static void OnExtWallAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            AutoDimSettings window = (AutoDimSettings)d;

            if (window.IsUserClick)
            {
                window.IsUserClick = false;
                window.ExtWallAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(window.ExtWallAutoDimRelocateWidthFactor, 6);
                window.IsUserClick = true;
            }
        }

        /// <summary>
        /// Exterior wall height factor, formatted by its callback under the IsUserClick guard.
        /// </summary>
        public static readonly DependencyProperty ExtWallAutoDimRelocateHeightFactorProperty =
            DependencyProperty.Register(
                "ExtWallAutoDimRelocateHeightFactor",
                typeof(string),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateHeightFactorChanged))
            );

        public string ExtWallAutoDimRelocateHeightFactor
        {
            get { return Conversions.ToString(GetValue(ExtWallAutoDimRelocateHeightFactorProperty)); }
            set { SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value); }
        }

        private static void OnExtWallAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            AutoDimSettings window = (AutoDimSettings)d;

            if (window.IsUserClick)
            {
                window.IsUserClick = false;
                window.ExtWallAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(window.ExtWallAutoDimRelocateHeightFactor, 6);

                window.IsUserClick = true;
            }
        }

        /// <summary>
        /// Grouped exterior views for the tree. The constructor creates it empty, and
        /// ExtAutoDimViewGroups_SelectedItemChanged scans it for the selected view.
        /// </summary>
        public static readonly DependencyProperty ExtAutoDimViewGroupsProperty =
            DependencyProperty.Register(
                "ExtAutoDimViewGroups",
                typeof(ObservableCollection<ViewGroup>),
                typeof(AutoDimSettings)
            );

        public ObservableCollection<ViewGroup> ExtAutoDimViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(ExtAutoDimViewGroupsProperty); }
            set { SetValue(ExtAutoDimViewGroupsProperty, value); }
        }

        /// <summary>
        /// Interior view groups. The selection handler scans them, and every handler that cascades
        /// project wall-type modes walks them to reach checked views.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimViewGroupsProperty =
            DependencyProperty.Register(
                "IntAutoDimViewGroups",
                typeof(ObservableCollection<ViewGroup>),
                typeof(AutoDimSettings)
            );

        public ObservableCollection<ViewGroup> IntAutoDimViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(IntAutoDimViewGroupsProperty); }
            set { SetValue(IntAutoDimViewGroupsProperty, value); }
        }

        /// <summary>
        /// Dimension type choices. The constructor creates the list empty and nothing in this class
        /// adds to it.
        /// </summary>
        public static readonly DependencyProperty DimensionTypesProperty =
            DependencyProperty.Register(
                "DimensionTypes",
                typeof(ObservableCollection<DimensionType>),
                typeof(AutoDimSettings)
            );

        public ObservableCollection<DimensionType> DimensionTypes
        {
            get { return (ObservableCollection<DimensionType>)GetValue(DimensionTypesProperty); }
            set { SetValue(DimensionTypesProperty, value); }
        }

        /// <summary>
        /// Window-level interior dimension type. IntAutoDimViewClickCommand_Execute assigns it to a
        /// view when the view is checked. The wall and opening types below go to exterior views the
        /// same way.
        /// </summary>
        public static readonly DependencyProperty AutoDimInteriorTypeProperty =
            DependencyProperty.Register(
                "AutoDimInteriorType",
                typeof(DimensionType),
                typeof(AutoDimSettings)
            );

        public DimensionType AutoDimInteriorType
        {
            get { return (DimensionType)GetValue(AutoDimInteriorTypeProperty); }
            set { SetValue(AutoDimInteriorTypeProperty, value); }
        }

        public static readonly DependencyProperty AutoDimWallTypeProperty =
            DependencyProperty.Register(
                "AutoDimWallType",
                typeof(DimensionType),
                typeof(AutoDimSettings)
            );

        public DimensionType AutoDimWallType
        {
            get { return (DimensionType)GetValue(AutoDimWallTypeProperty); }
            set { SetValue(AutoDimWallTypeProperty, value); }
        }

        public static readonly DependencyProperty AutoDimOpeningTypeProperty =
            DependencyProperty.Register(
                "AutoDimOpeningType",
                typeof(DimensionType),
                typeof(AutoDimSettings)
            );

        public DimensionType AutoDimOpeningType
        {
            get { return (DimensionType)GetValue(AutoDimOpeningTypeProperty); }
            set { SetValue(AutoDimOpeningTypeProperty, value); }
        }

        /// <summary>
        /// Window-level offsets, spacings and hide-overall rules. It is not assigned in this class,
        /// yet OkCommand_CanExecute and ExtAutoDimViewClickCommand_Execute read its members without
        /// a null check, so it must be set before either runs.
        /// </summary>
        public static DependencyProperty AutoDimSpacingProperty =
            DependencyProperty.Register(
                "AutoDimSpacing",
                typeof(AutoDimSpacing),
                typeof(AutoDimSettings)
            );

        public AutoDimSpacing AutoDimSpacing
        {
            get { return (AutoDimSpacing)GetValue(AutoDimSpacingProperty); }
            set { SetValue(AutoDimSpacingProperty, value); }
        }

        /// <summary>
        /// Exterior view selected in the tree, or null when the selected node is not a view. Only
        /// ExtAutoDimViewGroups_SelectedItemChanged sets it.
        /// </summary>
        public static DependencyProperty SelExtAutoDimViewProperty =
            DependencyProperty.Register(
                "SelExtAutoDimView",
                typeof(ViewModel),
                typeof(AutoDimSettings)
            );

        public ViewModel SelExtAutoDimView
        {
            get { return (ViewModel)GetValue(SelExtAutoDimViewProperty); }
            set { SetValue(SelExtAutoDimViewProperty, value); }
        }

        /// <summary>
        /// Selected interior view. ViewIntAutoDimWallTypesClickCommand_Execute,
        /// OverrideViewWallTypesCommand_Execute and CheckBox_Click dereference it, so they assume a
        /// view is selected.
        /// </summary>
        public static DependencyProperty SelIntAutoDimViewProperty =
            DependencyProperty.Register(
                "SelIntAutoDimView",
                typeof(ViewModel),
                typeof(AutoDimSettings)
            );

        public ViewModel SelIntAutoDimView
        {
            get { return (ViewModel)GetValue(SelIntAutoDimViewProperty); }
            set { SetValue(SelIntAutoDimViewProperty, value); }
        }

        /// <summary>
        /// True when the document holds a family named AutoDim(GarbeRen) at construction, or after
        /// the load command completes without an exception.
        /// </summary>
        public static readonly DependencyProperty IsAutoDimFamilyLoadedProperty =
            DependencyProperty.Register(
                "IsAutoDimFamilyLoaded",
                typeof(bool),
                typeof(AutoDimSettings)
            );

        public bool IsAutoDimFamilyLoaded
        {
            get { return Conversions.ToBoolean(GetValue(IsAutoDimFamilyLoadedProperty)); }
            set { SetValue(IsAutoDimFamilyLoadedProperty, value); }
        }

        /// <summary>
        /// Modes from GarbeRenDefaults.GetIntAutoDimWallModes. The two override commands find an
        /// entry by matching its Value to the command parameter.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimWallModesProperty =
            DependencyProperty.Register(
                "IntAutoDimWallModes",
                typeof(ObservableCollection<EnumModel>),
                typeof(AutoDimSettings)
            );

        public ObservableCollection<EnumModel> IntAutoDimWallModes
        {
            get { return (ObservableCollection<EnumModel>)GetValue(IntAutoDimWallModesProperty); }
            set { SetValue(IntAutoDimWallModesProperty, value); }
        }

        /// <summary>
        /// Window default interior wall mode. Its callback reseeds the project rows that are not
        /// overridden.
        /// </summary>
        public static readonly DependencyProperty SelIntAutoDimWallModeProperty =
            DependencyProperty.Register(
                "SelIntAutoDimWallMode",
                typeof(EnumModel),
                typeof(AutoDimSettings),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelIntAutoDimWallMode))
            );

        public EnumModel SelIntAutoDimWallMode
        {
            get { return (EnumModel)GetValue(SelIntAutoDimWallModeProperty); }
            set { SetValue(SelIntAutoDimWallModeProperty, value); }
        }

        /// <summary>
        /// Copies the new default into each project row without a project-level override, so those
        /// rows follow the default. View rows are not touched here; they get modes when a view is
        /// checked or a project row is toggled.
        /// </summary>
        private static void OnSelIntAutoDimWallMode(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            AutoDimSettings window = (AutoDimSettings)d;

            foreach (WallTypeModel wtm in window.ProjIntAutoDimWallTypes)
            {
                if (!wtm.IsCheckedProjectLevel)
                    wtm.IntAutoDimWallMode = window.SelIntAutoDimWallMode;
            }
        }

        /// <summary>
        /// Project-level wall-type rows, each with IsCheckedProjectLevel and a mode. They are
        /// matched to a view's rows by the wall type's element id value.
        /// </summary>
        public static readonly DependencyProperty ProjIntAutoDimWallTypesProperty =
            DependencyProperty.Register(
                "ProjIntAutoDimWallTypes",
                typeof(ObservableCollection<WallTypeModel>),
                typeof(AutoDimSettings)
            );

        public ObservableCollection<WallTypeModel> ProjIntAutoDimWallTypes
        {
            get { return (ObservableCollection<WallTypeModel>)GetValue(ProjIntAutoDimWallTypesProperty); }
            set { SetValue(ProjIntAutoDimWallTypesProperty, value); }
        }

        public static readonly DependencyProperty SelProjIntAutoDimWallTypeProperty =
            DependencyProperty.Register(
                "SelProjIntAutoDimWallType",
                typeof(WallTypeModel),
                typeof(AutoDimSettings)
            );

        public WallTypeModel SelProjIntAutoDimWallType
        {
            get { return (WallTypeModel)GetValue(SelProjIntAutoDimWallTypeProperty); }
            set { SetValue(SelProjIntAutoDimWallTypeProperty, value); }
        }

        /// <summary>
        /// Clearing DataContext on close detaches the window's bindings from itself.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
        }

        /// <summary>
        /// Closes without setting DialogResult, so a caller using ShowDialog receives false.
        /// </summary>
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            Close();
        }

        /// <summary>
        /// Rebuilds SelExtAutoDimView from the ViewModel IsSelected flags rather than from
        /// e.NewValue. It is cleared first, then the first view with IsSelected, searched group by
        /// group, becomes the selection. When only a group node is selected, no view matches and it
        /// stays null.
        /// </summary>
        private void ExtAutoDimViewGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            SelExtAutoDimView = null;
            foreach (ViewGroup vg in ExtAutoDimViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.IsSelected)
                    {
                        if (!vm.Equals(SelExtAutoDimView))
                            SelExtAutoDimView = vm;

                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Same search for interior views. On a match it also hides the first column of the view
        /// wall-type grid when the view ignores project settings, and shows it otherwise.
        /// </summary>
        private void IntAutoDimViewGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            SelIntAutoDimView = null;
            foreach (ViewGroup vg in IntAutoDimViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.IsSelected)
                    {
                        if (!vm.Equals(SelIntAutoDimView))
                        {
                            SelIntAutoDimView = vm;

                            if (SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Hidden;
                            else
                                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Visible;
                        }

                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Each read of this property builds a new RelayCommand over the same pair of methods. The
        /// other command properties below work the same way.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand
                (
                    OkCommand_Execute, OkCommand_CanExecute
                );
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            // HideFrontOverallRuleString
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideFrontOverallRule))
            {
                // ValidRule returns null for an accepted rule; any non-null part is treated as
                // invalid.
                RulePart err = new OptRule(lspecFile, AutoDimSpacing.HideFrontOverallRule).ValidRule(lspecFile);
                if (err != null)
                {
                    ErrorMessage = $"Invalid option rule for Hide Exterior Overall @Front.";
                    return false;
                }
            }

            // HideBackOverallRuleString
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideBackOverallRule))
            {
                RulePart err = new OptRule(lspecFile, AutoDimSpacing.HideBackOverallRule).ValidRule(lspecFile);
                if (err != null)
                {
                    ErrorMessage = $"Invalid option rule for Hide Exterior Overall @Back.";
                    return false;
                }
            }

            // HideLeftOverallRuleString
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideLeftOverallRule))
            {
                RulePart err = new OptRule(lspecFile, AutoDimSpacing.HideLeftOverallRule).ValidRule(lspecFile);
                if (err != null)
                {
                    ErrorMessage = $"Invalid option rule for Hide Exterior Overall @Left.";
                    return false;
                }
            }

            // HideRightOverallRuleString
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideRightOverallRule))
            {
                RulePart err = new OptRule(lspecFile, AutoDimSpacing.HideRightOverallRule).ValidRule(lspecFile);
                if (err != null)
                {
                    ErrorMessage = $"Invalid option rule for Hide Exterior Overall @Right.";
                    return false;
                }
            }

            // Reached only when no rule failed, which clears any message left by an earlier
            // evaluation.
            ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Setting DialogResult to true makes ShowDialog return true to the caller. WPF allows this
        /// only on a window opened with ShowDialog.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            DialogResult = true;
            Close();
        }

        public ICommand LoadAutoDimFamilyCommand
        {
            get
            {
                return new RelayCommand
                (
                    LoadAutoDimFamilyCommand_Execute, LoadAutoDimFamilyCommand_CanExecute
                );
            }
        }

        private bool LoadAutoDimFamilyCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Loads the family file from the add-in's Resources folder when the document lacks a
        /// family of that name. It reports success both after loading and when the family was
        /// already there.
        /// </summary>
        private void LoadAutoDimFamilyCommand_Execute(object obj)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            Assembly ExecutingAssembly = Assembly.GetExecutingAssembly();
            System.IO.FileInfo DLLInfo = new System.IO.FileInfo(ExecutingAssembly.Location);
            // The family file is looked for in a Resources folder under the parent of the
            // assembly's directory. With the DLL in <root>\bin, the path is
            // <root>\Resources\AutoDim(GarbeRen).rfa.
            string AutoDimFamilyFile = $@"{DLLInfo.Directory.Parent.FullName}\Resources\AutoDim(GarbeRen).rfa";

            // When the file is missing, nothing is loaded and IsAutoDimFamilyLoaded keeps its
            // value.
            if (System.IO.File.Exists(AutoDimFamilyFile))
            {
                try
                {
                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    collector.OfClass(typeof(Family));
                    // CompareString with text compare off is a binary, case-sensitive comparison,
                    // so a family named with different casing does not count as present.
                    IEnumerable<Family> families = collector.Select(fam => (Family)fam).Where(fam => Operators.CompareString(fam.Name, "AutoDim(GarbeRen)", false) == 0);

                    // Changes to the document need an open Transaction. Leaving the using block
                    // without Commit disposes the started transaction, which rolls back a failed
                    // load.
                    if (families.Count() < 1)
                    {
                        using (Transaction AutoDimFamilyTransaction = new Transaction(doc, "Load GarbeRen AutoDim Family"))
                        {
                            AutoDimFamilyTransaction.Start();
                            // Same path as AutoDimFamilyFile, built again from DLLInfo.
                            doc.LoadFamily($@"{DLLInfo.Directory.Parent.FullName}\Resources\AutoDim(GarbeRen).rfa");
                            AutoDimFamilyTransaction.Commit();
                        }
                    }

                    // IsAutoDimFamilyLoaded becomes true only after this message, so an exception
                    // in the load skips both.
                    MessageBox.Show("Annotation family 'AutoDim(GarbeRen)' has been loaded. Use this family to designate exterior wall and opening dimension locations.", "Auto Dimension Family Loaded", MessageBoxButton.OK, MessageBoxImage.Information);
                    IsAutoDimFamilyLoaded = true;

                }
                catch (Exception ex2)
                {
                    // SetProjectError and ClearProjectError keep the Visual Basic error state in
                    // step. Between them the error is shown to the user and logged with the
                    // exception.
                    ProjectData.SetProjectError(ex2);
                    Exception ex = ex2;
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading Auto Dimension Family");
                    Logger.LogError("LoadAutoDimFamilyCommand_Execute", ex);
                    ProjectData.ClearProjectError();
                }
            }
            else
            {
                MessageBox.Show("Unable to locate 'AutoDim(GarbeRen).rfa' file.", "Error Loading Auto Dimension Family", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public ICommand ExtAutoDimViewClickCommand
        {
            get
            {
                return new RelayCommand
                (
                    vm => ExtAutoDimViewClickCommand_Execute((ViewModel)vm), ExtAutoDimViewClickCommand_CanExecute
                );
            }
        }

        private bool ExtAutoDimViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// A true IsChecked seeds the view from the window-level exterior defaults. False or null
        /// clears them, since GetValueOrDefault turns null into false.
        /// </summary>
        private void ExtAutoDimViewClickCommand_Execute(ViewModel vm)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            if (vm.IsChecked.GetValueOrDefault())
            {
                vm.AutoDimOpeningType = AutoDimOpeningType;
                vm.AutoDimWallType = AutoDimWallType;

                // Each hide value is rebuilt as a new UnitViewModel with its doc, and both the
                // string and the double are copied, so the view and the window hold separate
                // objects.
                vm.ExtOpgAutoDimHideDims = new UnitViewModel(ExtOpgAutoDimHideDims.doc);
                vm.ExtOpgAutoDimHideDims.UserInputTypeString = ExtOpgAutoDimHideDims.UserInputTypeString;
                vm.ExtOpgAutoDimHideDims.UserInputTypeDouble = ExtOpgAutoDimHideDims.UserInputTypeDouble;

                vm.ExtWallAutoDimHideDims = new UnitViewModel(ExtWallAutoDimHideDims.doc);
                vm.ExtWallAutoDimHideDims.UserInputTypeString = ExtWallAutoDimHideDims.UserInputTypeString;
                vm.ExtWallAutoDimHideDims.UserInputTypeDouble = ExtWallAutoDimHideDims.UserInputTypeDouble;

                vm.ExtOpgAutoDimRelocateDims = ExtOpgAutoDimRelocateDims;
                vm.ExtWallAutoDimRelocateDims = ExtWallAutoDimRelocateDims;
                vm.ExtOpgAutoDimRelocateWidthFactor = ExtOpgAutoDimRelocateWidthFactor;
                vm.ExtWallAutoDimRelocateWidthFactor = ExtWallAutoDimRelocateWidthFactor;
                vm.ExtOpgAutoDimRelocateHeightFactor = ExtOpgAutoDimRelocateHeightFactor;
                vm.ExtWallAutoDimRelocateHeightFactor = ExtWallAutoDimRelocateHeightFactor;

                // A new AutoDimSpacing per view. Only the four offsets and four spacings are
                // copied below, each into a new UnitViewModel; its other members keep what the
                // constructor produces from lspecFile and doc.
                AutoDimSpacing autoDimSpacing = new AutoDimSpacing(lspecFile, doc);

                autoDimSpacing.FrontOffset = new UnitViewModel(AutoDimSpacing.FrontOffset.doc);
                autoDimSpacing.FrontOffset.UserInputTypeString = AutoDimSpacing.FrontOffset.UserInputTypeString;
                autoDimSpacing.FrontOffset.UserInputTypeDouble = AutoDimSpacing.FrontOffset.UserInputTypeDouble;

                autoDimSpacing.BackOffset = new UnitViewModel(AutoDimSpacing.BackOffset.doc);
                autoDimSpacing.BackOffset.UserInputTypeString = AutoDimSpacing.BackOffset.UserInputTypeString;
                autoDimSpacing.BackOffset.UserInputTypeDouble = AutoDimSpacing.BackOffset.UserInputTypeDouble;

                autoDimSpacing.LeftOffset = new UnitViewModel(AutoDimSpacing.LeftOffset.doc);
                autoDimSpacing.LeftOffset.UserInputTypeString = AutoDimSpacing.LeftOffset.UserInputTypeString;
                autoDimSpacing.LeftOffset.UserInputTypeDouble = AutoDimSpacing.LeftOffset.UserInputTypeDouble;

                autoDimSpacing.RightOffset = new UnitViewModel(AutoDimSpacing.RightOffset.doc);
                autoDimSpacing.RightOffset.UserInputTypeString = AutoDimSpacing.RightOffset.UserInputTypeString;
                autoDimSpacing.RightOffset.UserInputTypeDouble = AutoDimSpacing.RightOffset.UserInputTypeDouble;

                autoDimSpacing.FrontSpacing = new UnitViewModel(AutoDimSpacing.FrontSpacing.doc);
                autoDimSpacing.FrontSpacing.UserInputTypeString = AutoDimSpacing.FrontSpacing.UserInputTypeString;
                autoDimSpacing.FrontSpacing.UserInputTypeDouble = AutoDimSpacing.FrontSpacing.UserInputTypeDouble;

                autoDimSpacing.BackSpacing = new UnitViewModel(AutoDimSpacing.BackSpacing.doc);
                autoDimSpacing.BackSpacing.UserInputTypeString = AutoDimSpacing.BackSpacing.UserInputTypeString;
                autoDimSpacing.BackSpacing.UserInputTypeDouble = AutoDimSpacing.BackSpacing.UserInputTypeDouble;

                autoDimSpacing.LeftSpacing = new UnitViewModel(AutoDimSpacing.LeftSpacing.doc);
                autoDimSpacing.LeftSpacing.UserInputTypeString = AutoDimSpacing.LeftSpacing.UserInputTypeString;
                autoDimSpacing.LeftSpacing.UserInputTypeDouble = AutoDimSpacing.LeftSpacing.UserInputTypeDouble;

                autoDimSpacing.RightSpacing = new UnitViewModel(AutoDimSpacing.RightSpacing.doc);
                autoDimSpacing.RightSpacing.UserInputTypeString = AutoDimSpacing.RightSpacing.UserInputTypeString;
                autoDimSpacing.RightSpacing.UserInputTypeDouble = AutoDimSpacing.RightSpacing.UserInputTypeDouble;

                vm.AutoDimSpacing = autoDimSpacing;
            }
            else
            {
                // Clearing nulls the three dimension types and the spacing, gives fresh hide
                // values and turns relocation off. The view's factor strings are left as they
                // were.
                vm.AutoDimInteriorType = null;
                vm.AutoDimOpeningType = null;
                vm.AutoDimWallType = null;
                vm.ExtOpgAutoDimHideDims = new UnitViewModel(doc);
                vm.ExtWallAutoDimHideDims = new UnitViewModel(doc);
                vm.ExtOpgAutoDimRelocateDims = false;
                vm.ExtWallAutoDimRelocateDims = false;
                vm.AutoDimSpacing = null;
            }
        }

        public ICommand IntAutoDimViewClickCommand
        {
            get
            {
                return new RelayCommand
                (
                    vm => IntAutoDimViewClickCommand_Execute((ViewModel)vm), IntAutoDimViewClickCommand_CanExecute
                );
            }
        }

        private bool IntAutoDimViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Interior counterpart of the exterior click handler, which also syncs the view's
        /// wall-type rows with the project rows.
        /// </summary>
        private void IntAutoDimViewClickCommand_Execute(ViewModel vm)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            if (vm.IsChecked.GetValueOrDefault())
            {
                vm.AutoDimInteriorType = AutoDimInteriorType;

                vm.IntAutoDimHideDims = new UnitViewModel(IntAutoDimHideDims.doc);
                vm.IntAutoDimHideDims.UserInputTypeString = IntAutoDimHideDims.UserInputTypeString;
                vm.IntAutoDimHideDims.UserInputTypeDouble = IntAutoDimHideDims.UserInputTypeDouble;

                vm.IntAutoDimWallMode = SelIntAutoDimWallMode;
                vm.IntAutoDimRelocateDims = IntAutoDimRelocateDims;
                vm.IntAutoDimRelocateWidthFactor = IntAutoDimRelocateWidthFactor;

                // For each view row, the project row with the same wall type id decides the mode.
                // With a project override, the view row copies that row's flag and mode; otherwise
                // it takes the view mode just assigned. A view row with no matching project row is
                // left unchanged.
                foreach (WallTypeModel vmwtm in vm.IntAutoDimWallTypes)
                {
                    foreach (WallTypeModel wtm in ProjIntAutoDimWallTypes)
                    {
                        if (wtm.WallType.Id.Value == vmwtm.WallType.Id.Value)
                        {
                            if (wtm.IsCheckedProjectLevel == true)
                            {
                                vmwtm.IsCheckedProjectLevel = true;
                                vmwtm.IntAutoDimWallMode = wtm.IntAutoDimWallMode;
                            }
                            else
                            {
                                vmwtm.IsCheckedProjectLevel = false;
                                vmwtm.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                            }
                            break;
                        }
                    }
                }
            }
            else
            {
                vm.AutoDimInteriorType = null;
                vm.IntAutoDimHideDims = new UnitViewModel(doc);
                vm.IntAutoDimRelocateDims = false;
                // The view gets a placeholder mode with an empty name and value 0, while its rows
                // get null below.
                vm.IntAutoDimWallMode = new EnumModel("", 0);

                foreach (WallTypeModel wtm in vm.IntAutoDimWallTypes)
                {
                    wtm.IsCheckedProjectLevel = false;
                    wtm.IsCheckedViewLevel = false;
                    wtm.IntAutoDimWallMode = null;
                }

                // Clearing the ignore flag also shows the first grid column again if this view is
                // on display, matching the rule in the selection handler.
                vm.IgnoreProjIntAutoDimWallTypes = false;
                if (vm.Equals(SelIntAutoDimView)) dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Visible;
            }
        }

        public ICommand ProjIntAutoDimWallTypesClickCommand
        {
            get
            {
                return new RelayCommand
                (
                    wtmProj => ProjIntAutoDimWallTypesClickCommand_Execute((WallTypeModel)wtmProj), ProjIntAutoDimWallTypesClickCommand_CanExecute
                );
            }
        }

        private bool ProjIntAutoDimWallTypesClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Runs on a project row's checkbox click and treats IsCheckedProjectLevel as the row's new
        /// state. Only checked views are updated; unchecked views sync when they are next checked.
        /// </summary>
        private void ProjIntAutoDimWallTypesClickCommand_Execute(WallTypeModel wtmProj)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            if (!wtmProj.IsCheckedProjectLevel)
            {
                // Without the project override, the project row returns to the window default
                // mode. Matching view rows drop the project flag and, unless overridden in the
                // view, fall back to their view's mode.
                wtmProj.IntAutoDimWallMode = SelIntAutoDimWallMode;
                foreach (ViewGroup vg in IntAutoDimViewGroups)
                {
                    foreach (ViewModel vm in vg.Views)
                    {
                        if (vm.IsChecked.GetValueOrDefault())
                        {
                            foreach (WallTypeModel wtmView in vm.IntAutoDimWallTypes)
                            {
                                if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                                {
                                    wtmView.IsCheckedProjectLevel = false;
                                    if (!wtmView.IsCheckedViewLevel)
                                        wtmView.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // Override set: matching rows in checked views get the project flag and, unless
                // they are overridden in the view or the view ignores project settings, take the
                // project row's mode.
                foreach (ViewGroup vg in IntAutoDimViewGroups)
                {
                    foreach (ViewModel vm in vg.Views)
                    {
                        if (vm.IsChecked.GetValueOrDefault())
                        {
                            foreach (WallTypeModel wtmView in vm.IntAutoDimWallTypes)
                            {
                                if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                                {
                                    wtmView.IsCheckedProjectLevel = true;
                                    if (!wtmView.IsCheckedViewLevel && !vm.IgnoreProjIntAutoDimWallTypes)
                                        wtmView.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
        }

        public ICommand ViewIntAutoDimWallTypesClickCommand
        {
            get
            {
                return new RelayCommand
                (
                    wtm => ViewIntAutoDimWallTypesClickCommand_Execute((WallTypeModel)wtm), ViewIntAutoDimWallTypesClickCommand_CanExecute
                );
            }
        }

        private bool ViewIntAutoDimWallTypesClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Only clearing a view-level override changes anything here. The row then takes the
        /// project row's mode if it has a project override the view does not ignore, and otherwise
        /// the selected view's mode. Setting the override leaves the mode as it is.
        /// </summary>
        private void ViewIntAutoDimWallTypesClickCommand_Execute(WallTypeModel wtm)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            if (!wtm.IsCheckedViewLevel)
            {
                if (!wtm.IsCheckedProjectLevel || SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                    wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode;
                else
                {
                    foreach (WallTypeModel wtmProj in ProjIntAutoDimWallTypes)
                    {
                        if (wtmProj.WallType.Id.Value == wtm.WallType.Id.Value)
                        {
                            wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The parameter goes through Conversions.ToInteger, so a numeric string such as "2" from
        /// XAML works, while a non-numeric string throws in the conversion.
        /// </summary>
        public ICommand OverrideViewWallTypesCommand
        {
            get
            {
                return new RelayCommand
                (
                    _override => OverrideViewWallTypesCommand_Execute(Conversions.ToInteger(_override)), OverrideViewWallTypesCommand_CanExecute
                );
            }
        }

        private bool OverrideViewWallTypesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Acts on each selected row of the view grid. A non-negative value marks the row
        /// overridden and assigns the mode with that Value. A negative value removes the override
        /// and resolves the mode. Example: -1 on a row with project mode X, in a view not ignoring
        /// project settings, gives X.
        /// </summary>
        private void OverrideViewWallTypesCommand_Execute(int _override)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            foreach (WallTypeModel wtm in dgViewIntAutoDimWallTypes.SelectedItems)
            {
                if (_override >= 0)
                {
                    wtm.IsCheckedViewLevel = true;
                    foreach (EnumModel em in IntAutoDimWallModes)
                    {
                        if (em.Value == _override)
                        {
                            wtm.IntAutoDimWallMode = em;
                            break;
                        }
                    }
                }
                else
                {
                    wtm.IsCheckedViewLevel = false;
                    if (wtm.IsCheckedProjectLevel && !SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                    {
                        foreach (WallTypeModel wtmProj in ProjIntAutoDimWallTypes)
                        {
                            if (wtmProj.WallType.Id.Value == wtm.WallType.Id.Value)
                            {
                                wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                    else
                    {
                        wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode;
                    }
                }
            }
        }

        public ICommand OverrideProjectWallTypesCommand
        {
            get
            {
                return new RelayCommand
                (
                    _override => OverrideProjectWallTypesCommand_Execute(Conversions.ToInteger(_override)), OverrideProjectWallTypesCommand_CanExecute
                );
            }
        }

        private bool OverrideProjectWallTypesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Same pattern for the project grid, with each change pushed to matching rows of checked
        /// views. Setting marks them project-level and hands them the mode unless they have a view
        /// override or their view ignores project settings.
        /// </summary>
        private void OverrideProjectWallTypesCommand_Execute(int _override)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            foreach (WallTypeModel wtm in dgProjectIntAutoDimWallTypes.SelectedItems)
            {
                if (_override >= 0)
                {
                    wtm.IsCheckedProjectLevel = true;
                    foreach (EnumModel em in IntAutoDimWallModes)
                    {
                        if (em.Value == _override)
                        {
                            wtm.IntAutoDimWallMode = em;
                            foreach (ViewGroup vg in IntAutoDimViewGroups)
                            {
                                foreach (ViewModel vm in vg.Views)
                                {
                                    if (vm.IsChecked.GetValueOrDefault())
                                    {
                                        foreach (WallTypeModel wtmView in vm.IntAutoDimWallTypes)
                                        {
                                            if (wtmView.WallType.Id.Value == wtm.WallType.Id.Value)
                                            {
                                                wtmView.IsCheckedProjectLevel = true;
                                                if (!wtmView.IsCheckedViewLevel && !vm.IgnoreProjIntAutoDimWallTypes)
                                                    wtmView.IntAutoDimWallMode = em;
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                            // If no mode has the given Value, the row's flag is set but its mode
                            // is kept and no view row is updated.
                            break;
                        }
                    }
                }
                else
                {
                    // A negative value clears the project override, resets the row to the window
                    // default mode, and returns matching view rows without a view override to
                    // their view's mode.
                    wtm.IsCheckedProjectLevel = false;
                    wtm.IntAutoDimWallMode = SelIntAutoDimWallMode;

                    foreach (ViewGroup vg in IntAutoDimViewGroups)
                    {
                        foreach (ViewModel vm in vg.Views)
                        {
                            if (vm.IsChecked.GetValueOrDefault())
                            {
                                foreach (WallTypeModel wtmView in vm.IntAutoDimWallTypes)
                                {
                                    if (wtmView.WallType.Id.Value == wtm.WallType.Id.Value)
                                    {
                                        wtmView.IsCheckedProjectLevel = false;
                                        if (!wtmView.IsCheckedViewLevel)
                                            wtmView.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }


        #endregion

        /// <summary>
        /// The document must already be open. It drives the lspecFile lookup, the family check and
        /// every UnitViewModel created here.
        /// </summary>
        public AutoDimSettings(Document _doc)
        {
            // IsUserClick is set before InitializeComponent and the factor assignments, so the
            // initial "1" values also pass through FormatStringToDecimal.
            IsUserClick = true;

            InitializeComponent();
            doc = _doc;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            IsProjectInfoEditable = true;
            ErrorMessage = "";
            WidthFactorTooltip = "Width Factor refers to whether or not a dimension segments text width exceeds\r\n" +
                                 "it's own extension lines. When this occurs, GarbeRen will relocate the dimension text resulting\r\n" +
                                 "in a leader line being drawn back to the original text location.\r\n\r\n" +
                                 "Use this setting to fine tune the behavior.\r\n" +
                                 "Setting values > 1.000000 instruct GarbeRen to be less critical and result in fewer relocated dimensions.\r\n" +
                                 "Setting values < 1.000000 instruct GarbeRen to be more critical and result in more relocated dimensions.";
            HeightFactorTooltip = "Height Factor refers to whether or not relocated exterior dimension segments\r\n" +
                                  "easily fit within their respective dimension rows. When GarbeRen determines a segment\r\n" +
                                  "should be relocated, it then calculates based on exterior dimension spacing and dimension\r\n" +
                                  "style properties if the relocated text may fit within it's respective row without\r\n" +
                                  "overlapping other dimension segments. If GarbeRen detects potential for overlapping dimensions,\r\n" +
                                  "it will relocate the dimension text to the next exterior dimension row.\r\n\r\n" +
                                  "Use this setting to fine tune the behavior.\r\n" +
                                  "Setting values > 1.000000 instruct GarbeRen to be less critical and result in fewer row shifts.\r\n" +
                                  "Setting values < 1.000000 instruct GarbeRen to be more critical and result in more row shifts.";

            // Detects the family by the same case-sensitive exact name match the load command
            // uses.
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(Family));
            IEnumerable<Family> families = collector.Select(fam => (Family)fam).Where(fam => Operators.CompareString(fam.Name, "AutoDim(GarbeRen)", false) == 0);

            if (families.Count() > 0)
                IsAutoDimFamilyLoaded = true;

            ExtAutoDimViewGroups = new ObservableCollection<ViewGroup>();
            IntAutoDimViewGroups = new ObservableCollection<ViewGroup>();

            IntAutoDimHideDims = new UnitViewModel(doc);
            ExtOpgAutoDimHideDims = new UnitViewModel(doc);
            // Only the imperial and metric units get a hint. For any other value the hint, and
            // with it HideDimensionsTooltip, keeps what the UnitViewModel constructor set.
            if (doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            {
                ExtOpgAutoDimHideDims.Hint = "Use this setting to hide particular dimension values. Most commonly used for hiding wall\r\n" +
                                             "thickness dimensions, values should be entered in decimal inches without the inch symbol.\r\n" +
                                             "Seperate multiple values using commas, and specify ranges using standard operators.\r\n" +
                                             "For Example: 3.5, 5.5, >=6 And <=8";
            }
            else if (doc.DisplayUnitSystem == DisplayUnit.METRIC)
            {
                ExtOpgAutoDimHideDims.Hint = "Use this setting to hide particular dimension values. Most commonly used for hiding wall\r\n" +
                                           "thickness dimensions, values should be entered in integer millimeters without the millimeters symbol.\r\n" +
                                           "Seperate multiple values using commas, and specify ranges using standard operators.\r\n" +
                                           "For Example: 100, 1000, >=100 And <=1000";
            }

            // A one-time copy; the wall and interior hide values get no hint of their own here.
            HideDimensionsTooltip = ExtOpgAutoDimHideDims.Hint;

            ExtWallAutoDimHideDims = new UnitViewModel(doc);
            // Factors start at "1". The tooltips describe values above 1 as less critical and
            // values below 1 as more critical.
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";

            LineStyles = new ObservableCollection<Element>();
            DimensionTypes = new ObservableCollection<DimensionType>();
            IntAutoDimWallModes = new ObservableCollection<EnumModel>(GarbeRenDefaults.GetIntAutoDimWallModes());
            ProjIntAutoDimWallTypes = new ObservableCollection<WallTypeModel>();

            // Set last, so the XAML bindings resolve against this window once its properties are
            // initialised.
            DataContext = this;
        }

        /// <summary>
        /// Re-entrancy guard for the factor callbacks. It is true outside a callback's own rewrite
        /// and false only during that rewrite.
        /// </summary>
        private bool IsUserClick;

        /// <summary>
        /// The sender's DataContext must be a project WallTypeModel row. On each drop-down close,
        /// even without a change, the row's mode goes to matching rows of checked views, except
        /// rows overridden in the view and views that ignore project settings.
        /// </summary>
        private void ComboBox_DropDownClosed(object sender, EventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");


            ComboBox comboBox = (ComboBox)sender;
            var wtmProj = (WallTypeModel)comboBox.DataContext;

            foreach (ViewGroup vg in IntAutoDimViewGroups)
            {
                foreach (ViewModel vm in vg.Views)
                {
                    if (vm.IsChecked.GetValueOrDefault())
                    {
                        foreach (WallTypeModel wtmView in vm.IntAutoDimWallTypes)
                        {
                            if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                            {
                                if (!wtmView.IsCheckedViewLevel && !vm.IgnoreProjIntAutoDimWallTypes) wtmView.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Re-applies the selected view's ignore setting after its checkbox changes. It toggles the
        /// first column, then gives each row with a project override but no view override either
        /// the view's mode or the project row's mode. Other rows are not touched.
        /// </summary>
        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            string MethodName = MethodBase.GetCurrentMethod().Name;
            Logger.LogDebug($"{"AutoDimSettings"}.{MethodName}");

            if (SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Hidden;
            else
                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Visible;

            foreach (WallTypeModel wtm in SelIntAutoDimView.IntAutoDimWallTypes)
            {
                if (wtm.IsCheckedProjectLevel && !wtm.IsCheckedViewLevel)
                {
                    if (SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                        wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode;
                    else
                    {
                        foreach (WallTypeModel wtmProj in ProjIntAutoDimWallTypes)
                        {
                            if (wtmProj.WallType.Id.Value == wtm.WallType.Id.Value)
                            {
                                wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
}

#pragma warning restore IDE0060
#pragma warning restore RCS1163 // Unused parameter.
#nullable enable
