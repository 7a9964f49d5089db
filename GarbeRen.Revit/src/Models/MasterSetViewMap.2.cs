/*
 * Holds the choices and selections for one MasterSetViewMap. There are choice lists for source
 * view type, source value type and option-set value type, lists of source-view, source-sheet and
 * target parameters, a selected entry for each, and a custom text value, all as WPF dependency
 * properties. None of the properties has a change callback, so selections are stored as set and
 * nothing is derived from them. The constructor holds all the logic: it builds the three choice
 * lists from their enums, takes the parameter lists new or from a template, and preselects the
 * first view type and value type.
 */
using GarbeRen.Common;
using GarbeRen.Revit.Tools;
using Autodesk.Revit.DB;
using System;
using System.Collections.ObjectModel;
using QuickLicenseMgr;
using System.Windows.Media.Animation;
using System.Windows.Controls.Primitives;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.UI;
using GarbeRen.Common.Tools;
using GarbeRen.Common.DataVerification;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Deriving from DependencyObject lets these properties hold bound values. Like any
    /// DependencyObject, an instance is tied to the thread that created it.
    /// </summary>
    public class MasterSetViewMap : DependencyObject
    {

        /// <summary>
        /// SourceViewTypes Dependency Property
        /// </summary>
        public static readonly DependencyProperty SourceViewTypesProperty =
            DependencyProperty.Register(nameof(SourceViewTypes), typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// SourceValueTypes Dependency Property
        /// </summary>
        public static readonly DependencyProperty SourceValueTypesProperty =
            DependencyProperty.Register(nameof(SourceValueTypes), typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// SourceViewParameters Dependency Property
        /// </summary>
        public static readonly DependencyProperty SourceViewParametersProperty =
            DependencyProperty.Register(nameof(SourceViewParameters), typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// SourceSheetParameters Dependency Property
        /// </summary>
        public static readonly DependencyProperty SourceSheetParametersProperty =
            DependencyProperty.Register(nameof(SourceSheetParameters), typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// OptionSetValueTypes Dependency Property
        /// </summary>
        public static readonly DependencyProperty OptionSetValueTypesProperty =
            DependencyProperty.Register(nameof(OptionSetValueTypes), typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// TargetParameters Dependency Property
        /// </summary>
        public static readonly DependencyProperty TargetParametersProperty =
            DependencyProperty.Register(nameof(TargetParameters), typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));

        /// <summary>
        /// SelSourceViewType Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelSourceViewTypeProperty =
            DependencyProperty.Register(nameof(SelSourceViewType), typeof(EnumModel), typeof(MasterSetViewMap));

        /// <summary>
        /// SelSourceValueType Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelSourceValueTypeProperty =
            DependencyProperty.Register(nameof(SelSourceValueType), typeof(EnumModel), typeof(MasterSetViewMap));

        /// <summary>
        /// SelSourceViewParameter Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelSourceViewParameterProperty =
            DependencyProperty.Register(nameof(SelSourceViewParameter), typeof(ParameterModel), typeof(MasterSetViewMap));

        /// <summary>
        /// SelSourceSheetParameter Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelSourceSheetParameterProperty =
            DependencyProperty.Register(nameof(SelSourceSheetParameter), typeof(ParameterModel), typeof(MasterSetViewMap));

        /// <summary>
        /// SelOptSetValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelOptSetValueProperty =
            DependencyProperty.Register(nameof(SelOptSetValue), typeof(EnumModel), typeof(MasterSetViewMap));

        /// <summary>
        /// CustomValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty CustomValueProperty =
            DependencyProperty.Register(nameof(CustomValue), typeof(string), typeof(MasterSetViewMap));

        /// <summary>
        /// SelTargetParameter Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelTargetParameterProperty =
            DependencyProperty.Register(nameof(SelTargetParameter), typeof(ParameterModel), typeof(MasterSetViewMap));
        #region Properties

        /// <summary>
        /// Choices built by the constructor from MasterSetViewMapSourceViewType; SelSourceViewType
        /// starts as this list's first entry.
        /// </summary>
        public ObservableCollection<EnumModel> SourceViewTypes
        {
            get
            {
                return (ObservableCollection<EnumModel>)GetValue(SourceViewTypesProperty);
            }

            set
            {
                SetValue(SourceViewTypesProperty, value);
            }
        }

        /// <summary>
        /// Choices built from MasterSetViewMapSourceValueType; SelSourceValueType starts as this
        /// list's first entry.
        /// </summary>
        public ObservableCollection<EnumModel> SourceValueTypes
        {
            get
            {
                return (ObservableCollection<EnumModel>)GetValue(SourceValueTypesProperty);
            }

            set
            {
                SetValue(SourceValueTypesProperty, value);
            }
        }

        /// <summary>
        /// SourceViewParameters Property - get or sets SourceViewParameters Dependency Property value
        /// </summary>
        public ObservableCollection<ParameterModel> SourceViewParameters
        {
            get
            {
                return (ObservableCollection<ParameterModel>)GetValue(SourceViewParametersProperty);
            }

            set
            {
                SetValue(SourceViewParametersProperty, value);
            }
        }

        /// <summary>
        /// SourceSheetParameters Property - get or sets SourceSheetParameters Dependency Property value
        /// </summary>
        public ObservableCollection<ParameterModel> SourceSheetParameters
        {
            get
            {
                return (ObservableCollection<ParameterModel>)GetValue(SourceSheetParametersProperty);
            }

            set
            {
                SetValue(SourceSheetParametersProperty, value);
            }
        }

        /// <summary>
        /// OptionSetValueTypes Property - get or sets OptionSetValueTypes Dependency Property value
        /// </summary>
        public ObservableCollection<EnumModel> OptionSetValueTypes
        {
            get
            {
                return (ObservableCollection<EnumModel>)GetValue(OptionSetValueTypesProperty);
            }

            set
            {
                SetValue(OptionSetValueTypesProperty, value);
            }
        }

        /// <summary>
        /// TargetParameters Property - get or sets TargetParameters Dependency Property value
        /// </summary>
        public ObservableCollection<ParameterModel> TargetParameters
        {
            get
            {
                return (ObservableCollection<ParameterModel>)GetValue(TargetParametersProperty);
            }

            set
            {
                SetValue(TargetParametersProperty, value);
            }
        }

        /// <summary>
        /// SelSourceViewType Property - get or sets SelSourceViewType Dependency Property value
        /// </summary>
        public EnumModel SelSourceViewType
        {
            get
            {
                return (EnumModel)GetValue(SelSourceViewTypeProperty);
            }

            set
            {
                SetValue(SelSourceViewTypeProperty, value);
            }
        }

        /// <summary>
        /// SelSourceValueType Property - get or sets SelSourceValueType Dependency Property value
        /// </summary>
        public EnumModel SelSourceValueType
        {
            get
            {
                return (EnumModel)GetValue(SelSourceValueTypeProperty);
            }

            set
            {
                SetValue(SelSourceValueTypeProperty, value);
            }
        }

        /// <summary>
        /// SelSourceViewParameter Property - get or sets SelSourceViewParameter Dependency Property value
        /// </summary>
        public ParameterModel SelSourceViewParameter
        {
            get
            {
                return (ParameterModel)GetValue(SelSourceViewParameterProperty);
            }

            set
            {
                SetValue(SelSourceViewParameterProperty, value);
            }
        }

        /// <summary>
        /// SelSourceSheetParameter Property - get or sets SelSourceSheetParameter Dependency Property value
        /// </summary>
        public ParameterModel SelSourceSheetParameter
        {
            get
            {
                return (ParameterModel)GetValue(SelSourceSheetParameterProperty);
            }

            set
            {
                SetValue(SelSourceSheetParameterProperty, value);
            }
        }

        /// <summary>
        /// SelOptSetValue Property - get or sets SelOptSetValue Dependency Property value
        /// </summary>
        public EnumModel SelOptSetValue
        {
            // The constructor never sets this selection, so it stays null until assigned, unlike
            // SelSourceViewType and SelSourceValueType.
            get
            {
                return (EnumModel)GetValue(SelOptSetValueProperty);
            }

            set
            {
                SetValue(SelOptSetValueProperty, value);
            }
        }

        /// <summary>
        /// CustomValue Property - get or sets CustomValue Dependency Property value
        /// </summary>
        public string CustomValue
        {
            get
            {
                return (string)GetValue(CustomValueProperty);
            }

            set
            {
                SetValue(CustomValueProperty, value);
            }
        }

        /// <summary>
        /// SelTargetParameter Property - get or sets SelTargetParameter Dependency Property value
        /// </summary>
        public ParameterModel SelTargetParameter
        {
            get
            {
                return (ParameterModel)GetValue(SelTargetParameterProperty);
            }

            set
            {
                SetValue(SelTargetParameterProperty, value);
            }
        }

        #endregion

        /// <summary>
        /// Builds the three enum choice lists again for every instance, so each map owns separate
        /// EnumModel objects. Only the three parameter lists are taken from tmplt; its selections
        /// and CustomValue are not copied.
        /// </summary>
        public MasterSetViewMap(MasterSetViewMap tmplt = null)
        {
            SourceViewTypes = new ObservableCollection<EnumModel>();
            // Enum.GetValues returns members ordered by their underlying values, so list order,
            // and which entry sits at index 0, follows the numeric values rather than declaration
            // order.
            foreach (MasterSetViewMapSourceViewType sourceViewType in Enum.GetValues(typeof(MasterSetViewMapSourceViewType)))
            {
                // Each member becomes an EnumModel holding its name text and its integer value; a
                // member whose value is 2 gives an entry with the number 2 and the member's name
                // as text.
                SourceViewTypes.Add(new EnumModel(sourceViewType.ToString(), (int)sourceViewType));
            }

            SourceValueTypes = new ObservableCollection<EnumModel>();
            foreach (MasterSetViewMapSourceValueType sourceValueType in Enum.GetValues(typeof(MasterSetViewMapSourceValueType)))
            {
                SourceValueTypes.Add(new EnumModel(sourceValueType.ToString(), (int)sourceValueType));
            }

            // This list is filled but never given a selection here.
            OptionSetValueTypes = new ObservableCollection<EnumModel>();
            foreach (OptionSetValueType ysov in Enum.GetValues(typeof(OptionSetValueType)))
            {
                OptionSetValueTypes.Add(new EnumModel(ysov.ToString(), (int)ysov));
            }

            if ((tmplt == null))
            {
                // Each [] creates a new ObservableCollection through the collection expression, so
                // maps built without a template never share lists.
                SourceViewParameters = [];
                SourceSheetParameters = [];
                TargetParameters = [];
            }

            else
            {
                // Assigns the template's collection objects themselves, not copies. Every map
                // built from the same template shares these lists, so a parameter added to one
                // map's TargetParameters also appears in the others. A null list on the template
                // is passed on as null.
                SourceViewParameters = tmplt.SourceViewParameters;
                SourceSheetParameters = tmplt.SourceSheetParameters;
                TargetParameters = tmplt.TargetParameters;
            }

            // Starts empty rather than at the null dependency-property default.
            CustomValue = "";
            // Preselects the first entries. Index 0 exists only when the enum has at least one
            // member; otherwise this indexing throws.
            SelSourceViewType = SourceViewTypes[0];
            SelSourceValueType = SourceValueTypes[0];
        }
    }
}
