/*
 * Code-behind for a WPF settings window that edits automatic dimensioning options for a Revit
 * document. The window is its own DataContext, so the XAML binds straight to the dependency
 * properties declared here. The constructor reads the document, fills in defaults and checks
 * whether the annotation family is present. Property-changed callbacks reformat the factor text
 * and reset the factors when relocation is switched off. Command handlers copy window-level
 * defaults into exterior and interior view models when a view is checked, and clear them when it
 * is unchecked. Interior wall-type modes follow a three-tier rule: a view-level override wins,
 * then the project-level setting unless the view ignores it, then the view's own mode.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class AutoDimSettings
    {
        #region Private Vars

        /// <summary>
        /// Value returned by GarbeRenDefaults.GetGarbeRenXML for the document in the constructor.
        /// It is passed to each OptRule both when building and validating it, and to every
        /// AutoDimSpacing created for a checked exterior view.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Revit document supplied to the constructor. It is used for element queries, for the
        /// family-loading transaction and for every fresh UnitViewModel built when a view is
        /// unchecked.
        /// </summary>
        Document doc;
        /// <summary>
        /// Re-entrancy guard for the factor callbacks. While it is true, a changed factor is
        /// rewritten in formatted form. Each callback clears it before writing back, so the nested
        /// change notification does nothing, then sets it again. The constructor sets it true
        /// before anything else, so even the initial factor assignments are formatted.
        /// </summary>
        bool IsUserClick;

        #endregion

        #region DP

        /// <summary>
        /// Tooltip text for the hide-dimensions inputs. The constructor copies it from the exterior
        /// opening hint, so it follows the document's display unit system.
        /// </summary>
        public string HideDimensionsTooltip
        {
            get
            {
                return Conversions.ToString(GetValue(HideDimensionsTooltipProperty));
            }
            set
            {
                SetValue(HideDimensionsTooltipProperty, value);
            }
        }

        public static readonly DependencyProperty HideDimensionsTooltipProperty = DependencyProperty.Register(nameof(HideDimensionsTooltip), typeof(string), typeof(AutoDimSettings));

        /// <summary>
        /// Tooltip explaining the width factor. It is set once in the constructor and not changed
        /// again in this class.
        /// </summary>
        public string WidthFactorTooltip
        {
            get
            {
                return Conversions.ToString(GetValue(WidthFactorTooltipProperty));
            }
            set
            {
                SetValue(WidthFactorTooltipProperty, value);
            }
        }

        public static readonly DependencyProperty WidthFactorTooltipProperty = DependencyProperty.Register(nameof(WidthFactorTooltip), typeof(string), typeof(AutoDimSettings));

        /// <summary>
        /// Tooltip explaining the height factor used by exterior relocation. Like the width
        /// tooltip, it is fixed in the constructor.
        /// </summary>
        public string HeightFactorTooltip
        {
            get
            {
                return Conversions.ToString(GetValue(HeightFactorTooltipProperty));
            }
            set
            {
                SetValue(HeightFactorTooltipProperty, value);
            }
        }

        public static readonly DependencyProperty HeightFactorTooltipProperty = DependencyProperty.Register(nameof(HeightFactorTooltip), typeof(string), typeof(AutoDimSettings));

        /// <summary>
        /// Message shown for a failed option rule. OkCommand_CanExecute sets it to the first
        /// failing side's text, or to an empty string when all rules pass.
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

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(AutoDimSettings));

        /// <summary>
        /// Set true by the constructor; nothing else in this class changes it.
        /// </summary>
        public bool IsProjectInfoEditable
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsProjectInfoEditableProperty));
            }
            set
            {
                SetValue(IsProjectInfoEditableProperty, value);
            }
        }

        public static readonly DependencyProperty IsProjectInfoEditableProperty = DependencyProperty.Register(nameof(IsProjectInfoEditable), typeof(bool), typeof(AutoDimSettings));

        /// <summary>
        /// Line style elements offered by the window. The constructor starts the collection empty
        /// and this class never adds to it.
        /// </summary>
        public ObservableCollection<Element> LineStyles
        {
            get
            {
                return (ObservableCollection<Element>)GetValue(LineStylesProperty);
            }
            set
            {
                SetValue(LineStylesProperty, value);
            }
        }

        public static readonly DependencyProperty LineStylesProperty = DependencyProperty.Register(nameof(LineStyles), typeof(ObservableCollection<Element>), typeof(AutoDimSettings));

        /// <summary>
        /// Selected line style for interior reference lines. Neither this nor the offset line style
        /// below is read by the commands in this class.
        /// </summary>
        public Element IntAutoDimReferenceLineStyle
        {
            get
            {
                return (Element)GetValue(IntAutoDimReferenceLineStyleProperty);
            }
            set
            {
                SetValue(IntAutoDimReferenceLineStyleProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimReferenceLineStyleProperty = DependencyProperty.Register(nameof(IntAutoDimReferenceLineStyle), typeof(Element), typeof(AutoDimSettings));

        public Element IntAutoDimOffsetLineStyle
        {
            get
            {
                return (Element)GetValue(IntAutoDimOffsetLineStyleProperty);
            }
            set
            {
                SetValue(IntAutoDimOffsetLineStyleProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimOffsetLineStyleProperty = DependencyProperty.Register(nameof(IntAutoDimOffsetLineStyle), typeof(Element), typeof(AutoDimSettings));

        /// <summary>
        /// Window-level interior hide-dimension values. When an interior view is checked, the
        /// string and double inputs are copied into a new UnitViewModel for that view, so later
        /// edits here do not reach views that are already checked.
        /// </summary>
        public UnitViewModel IntAutoDimHideDims
        {
            get
            {
                return (UnitViewModel)GetValue(IntAutoDimHideDimsProperty);
            }
            set
            {
                SetValue(IntAutoDimHideDimsProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimHideDimsProperty = DependencyProperty.Register(nameof(IntAutoDimHideDims), typeof(UnitViewModel), typeof(AutoDimSettings));

        /// <summary>
        /// Exterior opening hide values. The constructor sets its Hint by unit system, and its
        /// inputs are copied into each checked exterior view the same way as the interior ones.
        /// </summary>
        public UnitViewModel ExtOpgAutoDimHideDims
        {
            get
            {
                return (UnitViewModel)GetValue(ExtOpgAutoDimHideDimsProperty);
            }
            set
            {
                SetValue(ExtOpgAutoDimHideDimsProperty, value);
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimHideDimsProperty = DependencyProperty.Register(nameof(ExtOpgAutoDimHideDims), typeof(UnitViewModel), typeof(AutoDimSettings));

        public UnitViewModel ExtWallAutoDimHideDims
        {
            get
            {
                return (UnitViewModel)GetValue(ExtWallAutoDimHideDimsProperty);
            }
            set
            {
                SetValue(ExtWallAutoDimHideDimsProperty, value);
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimHideDimsProperty = DependencyProperty.Register(nameof(ExtWallAutoDimHideDims), typeof(UnitViewModel), typeof(AutoDimSettings));

        /// <summary>
        /// Whether interior dimension text may be relocated. Clearing it resets the interior width
        /// factor through the callback below.
        /// </summary>
        public bool IntAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IntAutoDimRelocateDimsProperty));
            }
            set
            {
                SetValue(IntAutoDimRelocateDimsProperty, value);
            }
        }

        /// <summary>
        /// The metadata attaches the reset callback but gives no default value, so the property
        /// starts false.
        /// </summary>
        public static readonly DependencyProperty IntAutoDimRelocateDimsProperty = DependencyProperty.Register(nameof(IntAutoDimRelocateDims), typeof(bool), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnIntAutoDimRelocateDimsChanged)));

        /// <summary>
        /// Only switching off has an effect: it writes "1" back into the width factor. That write
        /// passes through the width factor callback and is formatted while IsUserClick is true.
        /// Switching on leaves the factor as it was.
        /// </summary>
        private static void OnIntAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var _this = (AutoDimSettings)d;
            if (!_this.IntAutoDimRelocateDims)
                _this.IntAutoDimRelocateWidthFactor = "1";
        }

        public bool ExtOpgAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExtOpgAutoDimRelocateDimsProperty));
            }
            set
            {
                SetValue(ExtOpgAutoDimRelocateDimsProperty, value);
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateDimsProperty = DependencyProperty.Register(nameof(ExtOpgAutoDimRelocateDims), typeof(bool), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateDimsChanged)));

        /// <summary>
        /// Exterior opening counterpart. Turning relocation off resets both the width and height
        /// factors to "1", and each value then goes through its own formatting callback.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var _this = (AutoDimSettings)d;
            if (!_this.ExtOpgAutoDimRelocateDims)
            {
                _this.ExtOpgAutoDimRelocateWidthFactor = "1";
                _this.ExtOpgAutoDimRelocateHeightFactor = "1";
            }
        }

        public bool ExtWallAutoDimRelocateDims
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ExtWallAutoDimRelocateDimsProperty));
            }
            set
            {
                SetValue(ExtWallAutoDimRelocateDimsProperty, value);
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateDimsProperty = DependencyProperty.Register(nameof(ExtWallAutoDimRelocateDims), typeof(bool), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateDimsChanged)));

        /// <summary>
        /// Same reset as the opening callback, applied to the exterior wall width and height
        /// factors.
        /// </summary>
        private static void OnExtWallAutoDimRelocateDimsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var _this = (AutoDimSettings)d;
            if (!_this.ExtWallAutoDimRelocateDims)
            {
                _this.ExtWallAutoDimRelocateWidthFactor = "1";
                _this.ExtWallAutoDimRelocateHeightFactor = "1";
            }
        }

        /// <summary>
        /// Interior width factor, kept as text so the box can hold what the user typed. The
        /// callback below rewrites it in formatted form.
        /// </summary>
        public string IntAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(GetValue(IntAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                SetValue(IntAutoDimRelocateWidthFactorProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimRelocateWidthFactorProperty = DependencyProperty.Register(nameof(IntAutoDimRelocateWidthFactor), typeof(string), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnIntAutoDimRelocateWidthFactorChanged)));

        /// <summary>
        /// Reformats the new text with GarbeRenDefaults.FormatStringToDecimal, passing 6 as the
        /// second argument, and writes the result back. If the text changes, the write-back fires
        /// this callback again. Because IsUserClick is false during that write, the nested call
        /// does nothing, which prevents endless recursion. For example, the constructor's "1"
        /// arrives with the guard true, is formatted once, and the inner notification is skipped.
        /// </summary>
        private static void OnIntAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var _this = (AutoDimSettings)d;
            if (_this.IsUserClick)
            {
                _this.IsUserClick = false;
                _this.IntAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(_this.IntAutoDimRelocateWidthFactor, 6);
                _this.IsUserClick = true;
            }
        }

        public string ExtOpgAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(GetValue(ExtOpgAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value);
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateWidthFactorProperty = DependencyProperty.Register(nameof(ExtOpgAutoDimRelocateWidthFactor), typeof(string), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateWidthFactorChanged)));

        /// <summary>
        /// Same guarded reformat, applied to the exterior opening width factor.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var _this = (AutoDimSettings)d;
            if (_this.IsUserClick)
            {
                _this.IsUserClick = false;
                _this.ExtOpgAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(_this.ExtOpgAutoDimRelocateWidthFactor, 6);
                _this.IsUserClick = true;
            }
        }

        public string ExtOpgAutoDimRelocateHeightFactor
        {
            get
            {
                return Conversions.ToString(GetValue(ExtOpgAutoDimRelocateHeightFactorProperty));
            }
            set
            {
                SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value);
            }
        }

        public static readonly DependencyProperty ExtOpgAutoDimRelocateHeightFactorProperty = DependencyProperty.Register(nameof(ExtOpgAutoDimRelocateHeightFactor), typeof(string), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtOpgAutoDimRelocateHeightFactorChanged)));

        /// <summary>
        /// Guarded reformat for the exterior opening height factor. The debug entry is logged on
        /// every change, including the nested change caused by the write-back.
        /// </summary>
        private static void OnExtOpgAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OnExtOpgAutoDimRelocateHeightFactorChanged)}");

            var _this = (AutoDimSettings)d;
            if (_this.IsUserClick)
            {
                _this.IsUserClick = false;
                _this.ExtOpgAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(_this.ExtOpgAutoDimRelocateHeightFactor, 6);
                _this.IsUserClick = true;
            }
        }

        public string ExtWallAutoDimRelocateWidthFactor
        {
            get
            {
                return Conversions.ToString(GetValue(ExtWallAutoDimRelocateWidthFactorProperty));
            }
            set
            {
                SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value);
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateWidthFactorProperty = DependencyProperty.Register(nameof(ExtWallAutoDimRelocateWidthFactor), typeof(string), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateWidthFactorChanged)));

        /// <summary>
        /// Guarded reformat for the exterior wall width factor, logged the same way.
        /// </summary>
        private static void OnExtWallAutoDimRelocateWidthFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OnExtWallAutoDimRelocateWidthFactorChanged)}");

            var _this = (AutoDimSettings)d;
            if (_this.IsUserClick)
            {
                _this.IsUserClick = false;
                _this.ExtWallAutoDimRelocateWidthFactor = GarbeRenDefaults.FormatStringToDecimal(_this.ExtWallAutoDimRelocateWidthFactor, 6);
                _this.IsUserClick = true;
            }
        }

        public string ExtWallAutoDimRelocateHeightFactor
        {
            get
            {
                return Conversions.ToString(GetValue(ExtWallAutoDimRelocateHeightFactorProperty));
            }
            set
            {
                SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value);
            }
        }

        public static readonly DependencyProperty ExtWallAutoDimRelocateHeightFactorProperty = DependencyProperty.Register(nameof(ExtWallAutoDimRelocateHeightFactor), typeof(string), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnExtWallAutoDimRelocateHeightFactorChanged)));

        /// <summary>
        /// Guarded reformat for the exterior wall height factor, logged the same way.
        /// </summary>
        private static void OnExtWallAutoDimRelocateHeightFactorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OnExtWallAutoDimRelocateHeightFactorChanged)}");

            var _this = (AutoDimSettings)d;
            if (_this.IsUserClick)
            {
                _this.IsUserClick = false;
                _this.ExtWallAutoDimRelocateHeightFactor = GarbeRenDefaults.FormatStringToDecimal(_this.ExtWallAutoDimRelocateHeightFactor, 6);
                _this.IsUserClick = true;
            }
        }

        /// <summary>
        /// Exterior view groups shown in a tree. The selection handler scans each group's Views and
        /// the exterior click command edits them. The constructor starts the collection empty.
        /// </summary>
        public ObservableCollection<Models.ViewGroup> ExtAutoDimViewGroups
        {
            get
            {
                return (ObservableCollection<Models.ViewGroup>)GetValue(ExtAutoDimViewGroupsProperty);
            }
            set
            {
                SetValue(ExtAutoDimViewGroupsProperty, value);
            }
        }

        public static readonly DependencyProperty ExtAutoDimViewGroupsProperty = DependencyProperty.Register(nameof(ExtAutoDimViewGroups), typeof(ObservableCollection<Models.ViewGroup>), typeof(AutoDimSettings));

        /// <summary>
        /// Interior view groups. Besides selection, the project-level wall-type commands walk every
        /// group and every checked view in it to push project modes down.
        /// </summary>
        public ObservableCollection<Models.ViewGroup> IntAutoDimViewGroups
        {
            get
            {
                return (ObservableCollection<Models.ViewGroup>)GetValue(IntAutoDimViewGroupsProperty);
            }
            set
            {
                SetValue(IntAutoDimViewGroupsProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimViewGroupsProperty = DependencyProperty.Register(nameof(IntAutoDimViewGroups), typeof(ObservableCollection<Models.ViewGroup>), typeof(AutoDimSettings));

        /// <summary>
        /// Dimension types offered by the three type selectors. The constructor starts the
        /// collection empty.
        /// </summary>
        public ObservableCollection<DimensionType> DimensionTypes
        {
            get
            {
                return (ObservableCollection<DimensionType>)GetValue(DimensionTypesProperty);
            }
            set
            {
                SetValue(DimensionTypesProperty, value);
            }
        }

        public static readonly DependencyProperty DimensionTypesProperty = DependencyProperty.Register(nameof(DimensionTypes), typeof(ObservableCollection<DimensionType>), typeof(AutoDimSettings));

        /// <summary>
        /// Window default interior dimension type, copied into an interior view when the view is
        /// checked.
        /// </summary>
        public DimensionType AutoDimInteriorType
        {
            get
            {
                return (DimensionType)GetValue(AutoDimInteriorTypeProperty);
            }
            set
            {
                SetValue(AutoDimInteriorTypeProperty, value);
            }
        }

        public static readonly DependencyProperty AutoDimInteriorTypeProperty = DependencyProperty.Register(nameof(AutoDimInteriorType), typeof(DimensionType), typeof(AutoDimSettings));

        public DimensionType AutoDimWallType
        {
            get
            {
                return (DimensionType)GetValue(AutoDimWallTypeProperty);
            }
            set
            {
                SetValue(AutoDimWallTypeProperty, value);
            }
        }

        public static readonly DependencyProperty AutoDimWallTypeProperty = DependencyProperty.Register(nameof(AutoDimWallType), typeof(DimensionType), typeof(AutoDimSettings));

        public DimensionType AutoDimOpeningType
        {
            get
            {
                return (DimensionType)GetValue(AutoDimOpeningTypeProperty);
            }
            set
            {
                SetValue(AutoDimOpeningTypeProperty, value);
            }
        }

        public static readonly DependencyProperty AutoDimOpeningTypeProperty = DependencyProperty.Register(nameof(AutoDimOpeningType), typeof(DimensionType), typeof(AutoDimSettings));

        /// <summary>
        /// Window-level spacing and offset values plus the four hide overall rule strings.
        /// OkCommand_CanExecute and the exterior click command dereference it without a null check,
        /// and the constructor does not set it. It must therefore be assigned before either of them
        /// runs.
        /// </summary>
        public Models.AutoDimSpacing AutoDimSpacing
        {
            get
            {
                return (Models.AutoDimSpacing)GetValue(AutoDimSpacingProperty);
            }
            set
            {
                SetValue(AutoDimSpacingProperty, value);
            }
        }

        public static DependencyProperty AutoDimSpacingProperty = DependencyProperty.Register(nameof(AutoDimSpacing), typeof(Models.AutoDimSpacing), typeof(AutoDimSettings));

        /// <summary>
        /// Exterior view currently selected in the tree, or null when no view is selected. It is
        /// recomputed on every selection change.
        /// </summary>
        public Models.ViewModel SelExtAutoDimView
        {
            get
            {
                return (Models.ViewModel)GetValue(SelExtAutoDimViewProperty);
            }
            set
            {
                SetValue(SelExtAutoDimViewProperty, value);
            }
        }

        public static DependencyProperty SelExtAutoDimViewProperty = DependencyProperty.Register(nameof(SelExtAutoDimView), typeof(Models.ViewModel), typeof(AutoDimSettings));

        /// <summary>
        /// Interior view currently selected. The view-level wall-type commands and CheckBox_Click
        /// read its mode and its IgnoreProjIntAutoDimWallTypes flag.
        /// </summary>
        public Models.ViewModel SelIntAutoDimView
        {
            get
            {
                return (Models.ViewModel)GetValue(SelIntAutoDimViewProperty);
            }
            set
            {
                SetValue(SelIntAutoDimViewProperty, value);
            }
        }

        public static DependencyProperty SelIntAutoDimViewProperty = DependencyProperty.Register(nameof(SelIntAutoDimView), typeof(Models.ViewModel), typeof(AutoDimSettings));

        /// <summary>
        /// True when a family named exactly AutoDim(GarbeRen) was found in the constructor, or
        /// after the load command finishes without error.
        /// </summary>
        public bool IsAutoDimFamilyLoaded
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsAutoDimFamilyLoadedProperty));
            }
            set
            {
                SetValue(IsAutoDimFamilyLoadedProperty, value);
            }
        }

        public static readonly DependencyProperty IsAutoDimFamilyLoadedProperty = DependencyProperty.Register(nameof(IsAutoDimFamilyLoaded), typeof(bool), typeof(AutoDimSettings));

        /// <summary>
        /// Interior wall modes from GarbeRenDefaults.GetIntAutoDimWallModes. Both override commands
        /// pick from this list by matching EnumModel.Value to the command parameter.
        /// </summary>
        public ObservableCollection<Models.EnumModel> IntAutoDimWallModes
        {
            get
            {
                return (ObservableCollection<Models.EnumModel>)GetValue(IntAutoDimWallModesProperty);
            }
            set
            {
                SetValue(IntAutoDimWallModesProperty, value);
            }
        }

        public static readonly DependencyProperty IntAutoDimWallModesProperty = DependencyProperty.Register(nameof(IntAutoDimWallModes), typeof(ObservableCollection<Models.EnumModel>), typeof(AutoDimSettings));

        /// <summary>
        /// Window default interior wall mode. It is the fallback for project rows that are not set
        /// at project level, and it is copied into newly checked interior views.
        /// </summary>
        public Models.EnumModel SelIntAutoDimWallMode
        {
            get
            {
                return (Models.EnumModel)GetValue(SelIntAutoDimWallModeProperty);
            }
            set
            {
                SetValue(SelIntAutoDimWallModeProperty, value);
            }
        }

        public static readonly DependencyProperty SelIntAutoDimWallModeProperty = DependencyProperty.Register(nameof(SelIntAutoDimWallMode), typeof(Models.EnumModel), typeof(AutoDimSettings), (PropertyMetadata)new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelIntAutoDimWallMode)));

        /// <summary>
        /// When the default mode changes, every project wall type row that is not checked at
        /// project level takes the new mode, so unset rows follow the default. Rows checked at
        /// project level keep their own mode. Rows inside views that are already checked are not
        /// touched here.
        /// </summary>
        private static void OnSelIntAutoDimWallMode(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OnSelIntAutoDimWallMode)}");

            var _this = (AutoDimSettings)d;
            foreach (var wtm in _this.ProjIntAutoDimWallTypes)
            {
                if (!wtm.IsCheckedProjectLevel)
                    wtm.IntAutoDimWallMode = _this.SelIntAutoDimWallMode;
            }
        }

        /// <summary>
        /// Project-level wall type rows. Throughout this class they are matched to view rows by
        /// WallType.Id.Value rather than by reference.
        /// </summary>
        public ObservableCollection<Models.WallTypeModel> ProjIntAutoDimWallTypes
        {
            get
            {
                return (ObservableCollection<Models.WallTypeModel>)GetValue(ProjIntAutoDimWallTypesProperty);
            }
            set
            {
                SetValue(ProjIntAutoDimWallTypesProperty, value);
            }
        }

        public static readonly DependencyProperty ProjIntAutoDimWallTypesProperty = DependencyProperty.Register(nameof(ProjIntAutoDimWallTypes), typeof(ObservableCollection<Models.WallTypeModel>), typeof(AutoDimSettings));

        public Models.WallTypeModel SelProjIntAutoDimWallType
        {
            get
            {
                return (Models.WallTypeModel)GetValue(SelProjIntAutoDimWallTypeProperty);
            }
            set
            {
                SetValue(SelProjIntAutoDimWallTypeProperty, value);
            }
        }

        public static readonly DependencyProperty SelProjIntAutoDimWallTypeProperty = DependencyProperty.Register(nameof(SelProjIntAutoDimWallType), typeof(Models.WallTypeModel), typeof(AutoDimSettings));

        #endregion

        #region Commands

        /// <summary>
        /// Clearing DataContext when the window closes detaches the self-binding set at the end of
        /// the constructor.
        /// </summary>
        void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
        }

        /// <summary>
        /// Closes without setting DialogResult, so a modal caller receives false from ShowDialog.
        /// </summary>
        void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(Cancel_Click)}");

            Close();
        }

        /// <summary>
        /// Rebuilds the selection from scratch instead of using the event arguments. The selected
        /// view is cleared, then the groups and their views are searched in order, and the first
        /// view with IsSelected becomes SelExtAutoDimView. If no view is selected, for example when
        /// a group node is picked, the property stays null.
        /// </summary>
        void ExtAutoDimViewGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(ExtAutoDimViewGroups_SelectedItemChanged)}");

            SelExtAutoDimView = null;
            foreach (var group in ExtAutoDimViewGroups)
            {
                foreach (var viewmodel in group.Views)
                {
                    if (viewmodel.IsSelected)
                    {
                        if (!viewmodel.Equals(SelExtAutoDimView))
                        {
                            SelExtAutoDimView = viewmodel;
                        }
                        // Stops at the first selected view so that a later one cannot replace it.
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Same search for the interior tree, with one addition. The first column of the view wall
        /// type grid is hidden when the chosen view ignores project wall types, and shown
        /// otherwise.
        /// </summary>
        void IntAutoDimViewGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(IntAutoDimViewGroups_SelectedItemChanged)}");

            SelIntAutoDimView = null;
            foreach (var group in IntAutoDimViewGroups)
            {
                foreach (var viewmodel in group.Views)
                {
                    if (viewmodel.IsSelected)
                    {
                        if (!viewmodel.Equals(SelIntAutoDimView))
                        {
                            SelIntAutoDimView = viewmodel;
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

        ICommand _okCommand;

        /// <summary>
        /// Command objects are created on first access and cached in the backing field, so bindings
        /// that read the property repeatedly get the same instance.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return _okCommand = _okCommand ?? new Helpers.RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        /// <summary>
        /// Validates the four hide overall rules in the order front, back, left, right. A null or
        /// empty rule is skipped. A non-empty rule is parsed into an OptRule and checked with
        /// ValidRule, where a non-null result means the rule failed. The first failure sets
        /// ErrorMessage and disables OK. Each call builds new OptRule objects.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            //Hide Overall options rule validation
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideFrontOverallRule))
            {
                if (new Common.Models.OptRule(lspecFile, AutoDimSpacing.HideFrontOverallRule).ValidRule(lspecFile) is not null)
                {
                    this.ErrorMessage = "Invalid option rule for Hide Exterior Overall @Front.";
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideBackOverallRule))
            {
                if (new Common.Models.OptRule(lspecFile, AutoDimSpacing.HideBackOverallRule).ValidRule(lspecFile) is not null)
                {
                    this.ErrorMessage = "Invalid option rule for Hide Exterior Overall @Back.";
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideLeftOverallRule))
            {
                if (new Common.Models.OptRule(lspecFile, AutoDimSpacing.HideLeftOverallRule).ValidRule(lspecFile) is not null)
                {
                    this.ErrorMessage = "Invalid option rule for Hide Exterior Overall @Left.";
                    return false;
                }
            }
            if (!string.IsNullOrEmpty(AutoDimSpacing.HideRightOverallRule))
            {
                if (new Common.Models.OptRule(lspecFile, AutoDimSpacing.HideRightOverallRule).ValidRule(lspecFile) is not null)
                {
                    this.ErrorMessage = "Invalid option rule for Hide Exterior Overall @Right.";
                    return false;
                }
            }
            // Reached only when every non-empty rule passed. Clearing the message here removes any
            // earlier error text.
            this.ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Reached through the command, so CanExecute has already validated the rules. Setting
        /// DialogResult to true makes ShowDialog return true to a modal caller.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OkCommand_Execute)}");

            DialogResult = true;
            Close();
        }

        ICommand _loadAutoDimFamilyCommand;

        public ICommand LoadAutoDimFamilyCommand
        {
            get
            {
                return _loadAutoDimFamilyCommand = _loadAutoDimFamilyCommand ?? new Helpers.RelayCommand(LoadAutoDimFamilyCommand_Execute, LoadAutoDimFamilyCommand_CanExecute);
            }
        }

        /// <summary>
        /// Always enabled. The execute method checks for itself whether the file exists and whether
        /// the family is already in the document.
        /// </summary>
        private bool LoadAutoDimFamilyCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Loads the annotation family into the document unless a family with the exact name is
        /// already there. A missing file shows an error box and changes nothing. If the file
        /// exists, the document is searched for the family, and the file is loaded only if none is
        /// found. The load runs inside its own transaction, because Revit allows document changes
        /// only within one.
        /// </summary>
        private void LoadAutoDimFamilyCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(LoadAutoDimFamilyCommand_Execute)}");

            var a = Assembly.GetExecutingAssembly();
            var fInfo = new FileInfo(a.Location);
            // The family file path is built from the assembly location. For example, an assembly
            // in X\bin gives X\Resources\AutoDim(GarbeRen).rfa.
            string autoDimFile = fInfo.Directory.Parent.FullName + @"\" + "Resources" + @"\" + "AutoDim(GarbeRen).rfa";
            if (File.Exists(autoDimFile))
            {
                try
                {
                    var collector = new FilteredElementCollector(doc);
                    collector.OfClass(typeof(Family));
                    // Because string.Compare is called with ignoreCase false, a family whose name
                    // differs only in letter case does not count as a match.
                    var col = collector.Select((Element fam) => (Family)fam).Where((Family fam) => string.Compare(fam.Name, "AutoDim(GarbeRen)", false) == 0);
                    if (col.Count() < 1)
                    {
                        // The using declaration disposes the transaction at the end of this block,
                        // after Commit.
                        using var tx = new Transaction(doc, "Load GarbeRen AutoDim Family");
                        tx.Start();
                        doc.LoadFamily(fInfo.Directory.Parent.FullName + @"\" + "Resources" + @"\" + "AutoDim(GarbeRen).rfa");
                        tx.Commit();
                    }
                    // This message and the flag below are also reached when the family already
                    // existed and nothing was loaded.
                    MessageBox.Show("Annotation family 'AutoDim(GarbeRen)' has been loaded. Use this family to designate exterior wall and opening dimension locations.", "Auto Dimension Family Loaded", MessageBoxButton.OK, MessageBoxImage.Information);
                    IsAutoDimFamilyLoaded = true;
                }
                catch (Exception ex)
                {
                    // Any failure, including one from the transaction or LoadFamily, shows the
                    // standard error dialog and is logged. IsAutoDimFamilyLoaded is left
                    // unchanged.
                    Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("loading Auto Dimension Family");
                    Logger.LogError(nameof(LoadAutoDimFamilyCommand_Execute), ex);
                }
            }
            else
                MessageBox.Show("Unable to locate 'AutoDim(GarbeRen).rfa' file.", "Error Loading Auto Dimension Family", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        ICommand _extAutoDimViewClickCommand;

        public ICommand ExtAutoDimViewClickCommand
        {
            get
            {
                // The command parameter is cast to Models.ViewModel, so the binding has to pass
                // the clicked view model.
                return _extAutoDimViewClickCommand = _extAutoDimViewClickCommand ?? new Helpers.RelayCommand(_ => ExtAutoDimViewClickCommand_Execute((Models.ViewModel)_), ExtAutoDimViewClickCommand_CanExecute);
            }
        }

        private bool ExtAutoDimViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Acts on vm.IsChecked as it is when the command runs. A checked view receives a snapshot
        /// of the window defaults; any other state strips the view back to empty values.
        /// </summary>
        private void ExtAutoDimViewClickCommand_Execute(Models.ViewModel vm)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(ExtAutoDimViewClickCommand_Execute)}");

            if (vm.IsChecked == true)
            {
                vm.AutoDimOpeningType = AutoDimOpeningType;
                vm.AutoDimWallType = AutoDimWallType;

                // The new UnitViewModel instances carry copies of the string and double inputs.
                // The view keeps its own values, and later edits to the window-level fields do not
                // change them.
                vm.ExtOpgAutoDimHideDims = new UnitViewModel(ExtOpgAutoDimHideDims.doc)
                {
                    UserInputTypeString = ExtOpgAutoDimHideDims.UserInputTypeString,
                    UserInputTypeDouble = ExtOpgAutoDimHideDims.UserInputTypeDouble
                };
                vm.ExtWallAutoDimHideDims = new UnitViewModel(ExtWallAutoDimHideDims.doc)
                {
                    UserInputTypeString = ExtWallAutoDimHideDims.UserInputTypeString,
                    UserInputTypeDouble = ExtWallAutoDimHideDims.UserInputTypeDouble
                };

                // Relocation flags and factor strings are copied as values.
                vm.ExtOpgAutoDimRelocateDims = ExtOpgAutoDimRelocateDims;
                vm.ExtWallAutoDimRelocateDims = ExtWallAutoDimRelocateDims;
                vm.ExtOpgAutoDimRelocateWidthFactor = ExtOpgAutoDimRelocateWidthFactor;
                vm.ExtWallAutoDimRelocateWidthFactor = ExtWallAutoDimRelocateWidthFactor;
                vm.ExtOpgAutoDimRelocateHeightFactor = ExtOpgAutoDimRelocateHeightFactor;
                vm.ExtWallAutoDimRelocateHeightFactor = ExtWallAutoDimRelocateHeightFactor;

                // A fresh AutoDimSpacing is built for the view, and each of the eight offset and
                // spacing values is copied into its own UnitViewModel tied to the source value's
                // document. These eight values are the only ones copied into it here.
                var autoDim = new Models.AutoDimSpacing(lspecFile, doc);
                autoDim.FrontOffset = new UnitViewModel(AutoDimSpacing.FrontOffset.doc)
                {
                    UserInputTypeString = AutoDimSpacing.FrontOffset.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.FrontOffset.UserInputTypeDouble
                };
                autoDim.BackOffset = new UnitViewModel(AutoDimSpacing.BackOffset.doc)
                {
                    UserInputTypeString = AutoDimSpacing.BackOffset.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.BackOffset.UserInputTypeDouble
                };
                autoDim.LeftOffset = new UnitViewModel(AutoDimSpacing.LeftOffset.doc)
                {
                    UserInputTypeString = AutoDimSpacing.LeftOffset.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.LeftOffset.UserInputTypeDouble
                };
                autoDim.RightOffset = new UnitViewModel(AutoDimSpacing.RightOffset.doc)
                {
                    UserInputTypeString = AutoDimSpacing.RightOffset.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.RightOffset.UserInputTypeDouble
                };
                autoDim.FrontSpacing = new UnitViewModel(AutoDimSpacing.FrontSpacing.doc)
                {
                    UserInputTypeString = AutoDimSpacing.FrontSpacing.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.FrontSpacing.UserInputTypeDouble
                };
                autoDim.BackSpacing = new UnitViewModel(AutoDimSpacing.BackSpacing.doc)
                {
                    UserInputTypeString = AutoDimSpacing.BackSpacing.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.BackSpacing.UserInputTypeDouble
                };
                autoDim.LeftSpacing = new UnitViewModel(AutoDimSpacing.LeftSpacing.doc)
                {
                    UserInputTypeString = AutoDimSpacing.LeftSpacing.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.LeftSpacing.UserInputTypeDouble
                };
                autoDim.RightSpacing = new UnitViewModel(AutoDimSpacing.RightSpacing.doc)
                {
                    UserInputTypeString = AutoDimSpacing.RightSpacing.UserInputTypeString,
                    UserInputTypeDouble = AutoDimSpacing.RightSpacing.UserInputTypeDouble
                };
                vm.AutoDimSpacing = autoDim;
            }
            else
            {
                // Clearing the view: the three types become null, the hide values become new empty
                // UnitViewModels for the window's document, the relocation flags become false, and
                // the spacing object is dropped. The factor strings on the view are not reset.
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

        ICommand _intAutoDimViewClickCommand;

        public ICommand IntAutoDimViewClickCommand
        {
            get
            {
                return _intAutoDimViewClickCommand = _intAutoDimViewClickCommand ?? new Helpers.RelayCommand(_ => IntAutoDimViewClickCommand_Execute((Models.ViewModel)_), IntAutoDimViewClickCommand_CanExecute);
            }
        }

        private bool IntAutoDimViewClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Interior counterpart of the exterior click handler. Besides copying defaults, it
        /// reconciles each of the view's wall type rows with the project list.
        /// </summary>
        private void IntAutoDimViewClickCommand_Execute(Models.ViewModel vm)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(IntAutoDimViewClickCommand_Execute)}");

            if (vm.IsChecked == true)
            {
                vm.AutoDimInteriorType = AutoDimInteriorType;
                vm.IntAutoDimHideDims = new UnitViewModel(IntAutoDimHideDims.doc)
                {
                    UserInputTypeString = IntAutoDimHideDims.UserInputTypeString,
                    UserInputTypeDouble = IntAutoDimHideDims.UserInputTypeDouble
                };
                vm.IntAutoDimWallMode = SelIntAutoDimWallMode;
                vm.IntAutoDimRelocateDims = IntAutoDimRelocateDims;
                vm.IntAutoDimRelocateWidthFactor = IntAutoDimRelocateWidthFactor;

                // Each view row is matched to a project row by element id. If the project row is
                // checked at project level, the view row gets the project flag and the project
                // mode. Otherwise the flag is cleared and the row takes the view's own mode. The
                // view-level flag is not consulted here. For example, a project row with id 101
                // checked at mode X gives view row 101 the flag and X.
                foreach (var wt in vm.IntAutoDimWallTypes)
                {
                    foreach (var projWt in ProjIntAutoDimWallTypes)
                    {
                        if (projWt.WallType.Id.Value == wt.WallType.Id.Value)
                        {
                            if (projWt.IsCheckedProjectLevel)
                            {
                                wt.IsCheckedProjectLevel = true;
                                wt.IntAutoDimWallMode = projWt.IntAutoDimWallMode;
                            }
                            else
                            {
                                wt.IsCheckedProjectLevel = false;
                                wt.IntAutoDimWallMode = vm.IntAutoDimWallMode;
                            }
                            // Only the first project row with a matching id is used. View rows
                            // with no match are left as they were.
                            break;
                        }
                    }
                }
            }
            else
            {
                // Unchecking resets every interior setting on the view. The mode becomes an
                // EnumModel built from an empty string and 0, and each wall type row loses its
                // project flag, its view flag and its mode.
                vm.AutoDimInteriorType = null;
                vm.IntAutoDimHideDims = new UnitViewModel(doc);
                vm.IntAutoDimRelocateDims = false;
                vm.IntAutoDimWallMode = new Models.EnumModel("", 0);
                foreach (var wt in vm.IntAutoDimWallTypes)
                {
                    wt.IsCheckedProjectLevel = false;
                    wt.IsCheckedViewLevel = false;
                    wt.IntAutoDimWallMode = null;
                }
                // The ignore flag is cleared as well. If this view is the selected one, the grid's
                // first column, which is hidden for ignoring views, is shown again.
                vm.IgnoreProjIntAutoDimWallTypes = false;
                
                if (SelIntAutoDimView is not null && SelIntAutoDimView.Equals(vm))
                    dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Visible;
            }
        }

        ICommand _projIntAutoDimWallTypesClickCommand;
        public ICommand ProjIntAutoDimWallTypesClickCommand
        {
            get
            {
                return _projIntAutoDimWallTypesClickCommand = _projIntAutoDimWallTypesClickCommand ?? new Helpers.RelayCommand(_ => ProjIntAutoDimWallTypesClickCommand_Execute((Models.WallTypeModel)_), ProjIntAutoDimWallTypesClickCommand_CanExecute);
            }
        }

        private bool ProjIntAutoDimWallTypesClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Branches on the clicked project row's flag as it is when the command runs. When the flag
        /// is unset, the row falls back to the window default mode. In every checked interior view,
        /// the matching row then loses its project flag and, unless it has a view-level override,
        /// takes the view's own mode.
        /// </summary>
        private void ProjIntAutoDimWallTypesClickCommand_Execute(Models.WallTypeModel wtmProj)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(ProjIntAutoDimWallTypesClickCommand_Execute)}");

            if (!wtmProj.IsCheckedProjectLevel)
            {
                wtmProj.IntAutoDimWallMode = SelIntAutoDimWallMode;
                foreach (var group in IntAutoDimViewGroups)
                {
                    foreach (var vm in group.Views)
                    {
                        //Only update checked View Models
                        if (vm.IsChecked == true)
                        {
                            foreach (var wtmView in vm.IntAutoDimWallTypes)
                            {
                                //Find matching wall types
                                if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                                {
                                    wtmView.IsCheckedProjectLevel = false;
                                    //If View-Level Override is not checked, set ViewGroup.Views.WallType.IntAutoDimMode to the view's mode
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
                // When the flag is set, the matching row in every checked view gets the project
                // flag. It takes the project row's mode only when it has no view-level override
                // and the view does not ignore project wall types. Ignoring views still record the
                // flag, so CheckBox_Click can apply the project mode if ignoring is turned off
                // later.
                foreach (var group in IntAutoDimViewGroups)
                {
                    foreach (var vm in group.Views)
                    {
                        //Only update checked View Models
                        if (vm.IsChecked == true)
                        {
                            foreach (var wtmView in vm.IntAutoDimWallTypes)
                            {
                                //Find matching wall types
                                if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                                {
                                    wtmView.IsCheckedProjectLevel = true;
                                    //If View-Level Override is not checked, set ViewGroup.Views.WallType.IntAutoDimMode to Project-Level mode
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

        ICommand _viewIntAutoDimWallTypesClickCommand;
        public ICommand ViewIntAutoDimWallTypesClickCommand
        {
            get
            {
                return _viewIntAutoDimWallTypesClickCommand = _viewIntAutoDimWallTypesClickCommand ?? new Helpers.RelayCommand(_ => ViewIntAutoDimWallTypesClickCommand_Execute((Models.WallTypeModel)_), ViewIntAutoDimWallTypesClickCommand_CanExecute);
            }
        }

        private bool ViewIntAutoDimWallTypesClickCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Handles a view-level override check box. Setting the override does nothing here, so the
        /// row keeps its current mode. Clearing it restores the inherited mode: the project row's
        /// mode when the row has the project flag and the selected view does not ignore project
        /// types, otherwise the selected view's own mode. SelIntAutoDimView is dereferenced
        /// directly, so an interior view must be selected.
        /// </summary>
        private void ViewIntAutoDimWallTypesClickCommand_Execute(Models.WallTypeModel wtm)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(ViewIntAutoDimWallTypesClickCommand_Execute)}");

            if (!wtm.IsCheckedViewLevel)
            {
                if (wtm.IsCheckedProjectLevel && !SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                {
                    foreach (var projWt in ProjIntAutoDimWallTypes)
                    {
                        if (projWt.WallType.Id.Value == wtm.WallType.Id.Value)
                        {
                            wtm.IntAutoDimWallMode = projWt.IntAutoDimWallMode;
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

        ICommand _overrideViewWallTypesCommand;
        public ICommand OverrideViewWallTypesCommand
        {
            get
            {
                // The parameter goes through Conversions.ToInteger, so a string such as "2" from
                // XAML becomes 2. A negative value means the override is removed.
                return _overrideViewWallTypesCommand = _overrideViewWallTypesCommand ?? new Helpers.RelayCommand(_ => OverrideViewWallTypesCommand_Execute(Conversions.ToInteger(_)), OverrideViewWallTypesCommand_CanExecute);
            }
        }

        private bool OverrideViewWallTypesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Applies one mode to every selected row of the view wall type grid at once. For 0 or
        /// more, the view flag is set and the row takes the first IntAutoDimWallModes entry whose
        /// Value equals the parameter; with no match, the mode stays unchanged. A negative value
        /// clears the flag and restores the inherited mode, using the same rule as the view click
        /// command.
        /// </summary>
        private void OverrideViewWallTypesCommand_Execute(int _override)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OverrideViewWallTypesCommand_Execute)}");

            // Casting in the foreach means every selected grid item must be a WallTypeModel.
            foreach (Models.WallTypeModel wtrow in dgViewIntAutoDimWallTypes.SelectedItems)
            {
                if (_override >= 0)
                {
                    wtrow.IsCheckedViewLevel = true;
                    foreach (var itm in IntAutoDimWallModes)
                    {
                        if (itm.Value == _override)
                        {
                            wtrow.IntAutoDimWallMode = itm;
                            break;           
                        }
                    }
                }
                else
                {
                    wtrow.IsCheckedViewLevel = false;
                    if (wtrow.IsCheckedProjectLevel && !SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                    {
                        foreach (var projWt in ProjIntAutoDimWallTypes)
                        {
                            if (projWt.WallType.Id.Value == wtrow.WallType.Id.Value)
                            {
                                wtrow.IntAutoDimWallMode = projWt.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                    else
                    {
                        wtrow.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode;
                    }
                }
            }
        }

        ICommand _overrideProjectWallTypesCommand;
        public ICommand OverrideProjectWallTypesCommand
        {
            get
            {
                return _overrideProjectWallTypesCommand = _overrideProjectWallTypesCommand ?? new Helpers.RelayCommand(_ => OverrideProjectWallTypesCommand_Execute(Conversions.ToInteger(_)), OverrideProjectWallTypesCommand_CanExecute);
            }
        }

        private bool OverrideProjectWallTypesCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Project grid version. For 0 or more, each selected project row gets the project flag and
        /// the matching mode. The matching row in every checked interior view also gets the flag,
        /// and takes the mode unless it has a view override or the view ignores project types. For
        /// a negative value, the row is unflagged and falls back to the window default. The
        /// matching view rows drop the flag and, unless overridden, take their view's mode.
        /// </summary>
        private void OverrideProjectWallTypesCommand_Execute(int _override)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(OverrideProjectWallTypesCommand_Execute)}");
            
            foreach (Models.WallTypeModel wtrow in dgProjectIntAutoDimWallTypes.SelectedItems)
            {
                if (_override >= 0)
                {
                    wtrow.IsCheckedProjectLevel = true;
                    foreach (var itm in IntAutoDimWallModes)
                    {
                        if (itm.Value == _override)
                        {
                            wtrow.IntAutoDimWallMode = itm;
                            foreach (var group in IntAutoDimViewGroups)
                            {
                                foreach (var vm in group.Views)
                                {
                                    if (vm.IsChecked == true)
                                    {
                                        foreach (var wtmView in vm.IntAutoDimWallTypes)
                                        {
                                            if (wtmView.WallType.Id.Value == wtrow.WallType.Id.Value)
                                            {
                                                wtmView.IsCheckedProjectLevel = true;
                                                if (!wtmView.IsCheckedViewLevel && !vm.IgnoreProjIntAutoDimWallTypes)
                                                    wtmView.IntAutoDimWallMode = itm;
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                            // Leaving after the first matching mode keeps the push-down from
                            // running twice. If no mode matches, the row is flagged but neither it
                            // nor any view row changes mode.
                            break;
                        }
                    }
                }
                else
                {
                    wtrow.IsCheckedProjectLevel = false;
                    wtrow.IntAutoDimWallMode = SelIntAutoDimWallMode;
                    foreach (var group in IntAutoDimViewGroups)
                    {
                        foreach (var vm in group.Views)
                        {
                            if (vm.IsChecked == true)
                            {
                                foreach (var wtmView in vm.IntAutoDimWallTypes)
                                {
                                    if (wtmView.WallType.Id.Value == wtrow.WallType.Id.Value)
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
        /// Builds the window for one document. IsUserClick is set first, so factor assignments made
        /// here are formatted by their callbacks. doc is assigned before lspecFile because
        /// GetGarbeRenXML takes it. All defaults are in place before DataContext is set at the end.
        /// </summary>
        public AutoDimSettings(Document _doc)
        {
            IsUserClick = true;
            InitializeComponent();
            doc = _doc;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            IsProjectInfoEditable = true;
            ErrorMessage = "";
            WidthFactorTooltip = 
                "Width Factor refers to whether or not a dimension segments text width exceeds\r\n" +
                "it's own extension lines. When this occurs, GarbeRen will relocate the dimension text resulting\r\n" +
                "in a leader line being drawn back to the original text location.\r\n\r\n" +

                "Use this setting to fine tune the behavior.\r\n" +
                "Setting values > 1.000000 instruct GarbeRen to be less critical and result in fewer relocated dimensions.\r\n" +
                "Setting values < 1.000000 instruct GarbeRen to be more critical and result in more relocated dimensions.";
            HeightFactorTooltip = 
                "Height Factor refers to whether or not relocated exterior dimension segments\r\n" +
                "easily fit within their respective dimension rows. When GarbeRen determines a segment\r\n" +
                "should be relocated, it then calculates based on exterior dimension spacing and dimension\r\n" +
                "style properties if the relocated text may fit within it's respective row without\r\n" +
                "overlapping other dimension segments. If GarbeRen detects potential for overlapping dimensions,\r\n" +
                "it will relocate the dimension text to the next exterior dimension row.\r\n\r\n" +
                
                "Use this setting to fine tune the behavior.\r\n" +
                "Setting values > 1.000000 instruct GarbeRen to be less critical and result in fewer row shifts.\r\n" +
                "Setting values < 1.000000 instruct GarbeRen to be more critical and result in more row shifts.";
            
            // Same exact, case-sensitive name search as the load command. Finding at least one
            // family marks it as loaded; otherwise the flag keeps its default of false.
            var collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(Family));
            var col = collector.Select((Element fam) => (Family)fam).Where((Family fam) => string.Compare(fam.Name, "AutoDim(GarbeRen)", false) == 0);
            if (col.Count() > 0)
                IsAutoDimFamilyLoaded = true;

            ExtAutoDimViewGroups = new ObservableCollection<Models.ViewGroup>();
            IntAutoDimViewGroups = new ObservableCollection<Models.ViewGroup>();

            IntAutoDimHideDims = new UnitViewModel(doc);
            ExtOpgAutoDimHideDims = new UnitViewModel(doc);
            // The hint depends on the display unit system: imperial asks for decimal inches,
            // metric asks for integer millimetres. Only the exterior opening hide value receives a
            // hint here.
            if (doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
                ExtOpgAutoDimHideDims.Hint = 
                    $"Use this setting to hide particular dimension values. Most commonly used for hiding wall\r\n" +
                    $"thickness dimensions, values should be entered in decimal inches without the inch symbol.\r\n" +
                    $"Seperate multiple values using commas, and specify ranges using standard operators.\r\n" +
                    $"For Example: 3.5, 5.5, >=6 And <=8";
            else if (doc.DisplayUnitSystem == DisplayUnit.METRIC)
                ExtOpgAutoDimHideDims.Hint =
                    $"Use this setting to hide particular dimension values. Most commonly used for hiding wall\r\n" +
                    $"thickness dimensions, values should be entered in integer millimeters without the millimeters symbol.\r\n" +
                    $"Seperate multiple values using commas, and specify ranges using standard operators.\r\n" +
                    $"For Example: 100, 1000, >=100 And <=1000";
            // Copied after the hint is chosen, so the tooltip matches the document's units.
            HideDimensionsTooltip = ExtOpgAutoDimHideDims.Hint;
            ExtWallAutoDimHideDims = new UnitViewModel(doc);

            // Each of these assignments passes through its formatting callback, because
            // IsUserClick is already true.
            IntAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateWidthFactor = "1";
            ExtWallAutoDimRelocateWidthFactor = "1";
            ExtOpgAutoDimRelocateHeightFactor = "1";
            ExtWallAutoDimRelocateHeightFactor = "1";

            LineStyles = new ObservableCollection<Element>();
            DimensionTypes = new ObservableCollection<DimensionType>();

            // The modes come from GarbeRenDefaults. SelIntAutoDimWallMode is not set in the
            // constructor.
            IntAutoDimWallModes = new ObservableCollection<Models.EnumModel>(GarbeRenDefaults.GetIntAutoDimWallModes());
            ProjIntAutoDimWallTypes = new ObservableCollection<Models.WallTypeModel>();

            // Binding the window to itself lets the XAML reach every dependency property above by
            // name.
            DataContext = this;
        }

        /// <summary>
        /// Raised when a mode combo box in the project grid closes; the combo's DataContext is the
        /// project row it edits. The row's mode is pushed to the matching row of each checked
        /// interior view that has no view-level override and does not ignore project types. It runs
        /// on every close, even when the choice did not change.
        /// </summary>
        private void ComboBox_DropDownClosed(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(ComboBox_DropDownClosed)}");

            var cboMode = (ComboBox)sender;
            var wtmProj = (Models.WallTypeModel)cboMode.DataContext;

            foreach (var group in IntAutoDimViewGroups)
            {
                foreach (var vm in group.Views)
                {
                    //Only updated checked View Models
                    if (vm.IsChecked == true)
                    {
                        foreach (var wtmView in vm.IntAutoDimWallTypes)
                        {
                            //Find matching wall types
                            if (wtmView.WallType.Id.Value == wtmProj.WallType.Id.Value)
                            {
                                //If View-Level Override is not checked, set ViewGroup.Views.WallType.IntAutoDimMode to Project-Level mode
                                if (!wtmView.IsCheckedViewLevel && !vm.IgnoreProjIntAutoDimWallTypes)
                                    wtmView.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reapplies inheritance for the selected interior view after a check box click. First, the
        /// first column's visibility is set from the view's IgnoreProjIntAutoDimWallTypes flag.
        /// Then each row that has the project flag but no view override takes the view's mode if
        /// the view ignores project types, or the project row's mode otherwise. All other rows keep
        /// their mode.
        /// </summary>
        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimSettings)}.{nameof(CheckBox_Click)}");

            // With no interior view selected, there are no view rows to update.
            if (SelIntAutoDimView is null)
                return;

            if (SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Hidden;
            else
                dgViewIntAutoDimWallTypes.Columns[0].Visibility = Visibility.Visible;

            foreach (var wtm in SelIntAutoDimView.IntAutoDimWallTypes)
            {
                if (wtm.IsCheckedProjectLevel && !wtm.IsCheckedViewLevel)
                {
                    if (SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes)
                    {
                        wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode;
                    }
                    else
                    {
                        foreach (var projWt in ProjIntAutoDimWallTypes)
                        {
                            if (projWt.WallType.Id.Value == wtm.WallType.Id.Value)
                            {
                                wtm.IntAutoDimWallMode = projWt.IntAutoDimWallMode;
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
}
