/*
 * Pairs a Revit ViewSheetSet with a ViewSheetSetModel, PDF export settings, a Rule string and an
 * IsChecked flag. All of these are WPF dependency properties with no change callbacks, so the
 * object only stores what callers or bindings set. Both constructors give each instance its own
 * new ViewSheetSetModel and ExportPDFSettingsModel and an empty Rule. They differ in the sheet set
 * they hold and in IsChecked.
 */
using GarbeRen.Common;
using GarbeRen.Revit.Tools;
using Autodesk.Revit.DB;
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
    public class LotJobSheetSet : DependencyObject
    {

        /// <summary>
        /// ViewSheetSet Dependency Property
        /// </summary>
        public static readonly DependencyProperty ViewSheetSetProperty =
            DependencyProperty.Register(nameof(ViewSheetSet), typeof(ViewSheetSet), typeof(LotJobSheetSet));

        /// <summary>
        /// Holds the PDF export settings for this sheet set. Each constructor assigns a fresh
        /// instance, so editing one set's settings does not reach another's.
        /// </summary>
        public static readonly DependencyProperty ExportPDFSettingsModelProperty =
            DependencyProperty.Register(nameof(ExportPDFSettingsModel), typeof(ExportPDFSettingsModel), typeof(LotJobSheetSet));

        /// <summary>
        /// ViewSheetSetModel Dependency Property
        /// </summary>
        public static readonly DependencyProperty ViewSheetSetModelProperty =
            DependencyProperty.Register(nameof(ViewSheetSetModel), typeof(ViewSheetSetModel), typeof(LotJobSheetSet));

        /// <summary>
        /// Rule Dependency Property
        /// </summary>
        public static readonly DependencyProperty RuleProperty =
            DependencyProperty.Register("Rule", typeof(string), typeof(LotJobSheetSet));

        /// <summary>
        /// IsChecked Dependency Property
        /// </summary>
        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register(nameof(IsChecked), typeof(bool), typeof(LotJobSheetSet));
        #region Properties

        /// <summary>
        /// ViewSheetSet Property - get or sets ViewSheetSet Dependency Property value
        /// </summary>
        public ViewSheetSet ViewSheetSet
        {
            get
            {
                return (ViewSheetSet)GetValue(ViewSheetSetProperty);
            }

            set
            {
                SetValue(ViewSheetSetProperty, value);
            }
        }

        public ExportPDFSettingsModel ExportPDFSettingsModel
        {
            get
            {
                return (ExportPDFSettingsModel)GetValue(ExportPDFSettingsModelProperty);
            }

            set
            {
                SetValue(ExportPDFSettingsModelProperty, value);
            }
        }

        /// <summary>
        /// ViewSheetSetModel Property - get or sets ViewSheetSetModel Dependency Property value
        /// </summary>
        public ViewSheetSetModel ViewSheetSetModel
        {
            get
            {
                return (ViewSheetSetModel)GetValue(ViewSheetSetModelProperty);
            }

            set
            {
                SetValue(ViewSheetSetModelProperty, value);
            }
        }

        /// <summary>
        /// Rule Property - get or sets Rule Dependency Property value
        /// </summary>
        public string Rule
        {
            get
            {
                return (string)GetValue(RuleProperty);
            }

            set
            {
                SetValue(RuleProperty, value);
            }
        }

        /// <summary>
        /// IsChecked Property - get or sets IsChecked Dependency Property value
        /// </summary>
        public bool IsChecked
        {
            get
            {
                return (bool)GetValue(IsCheckedProperty);
            }

            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }

        #endregion

        /// <summary>
        /// Builds an entry with no sheet set yet, checked by default, with an empty rule and fresh
        /// models.
        /// </summary>
        public LotJobSheetSet()
        {
            // Entries made by this constructor start selected.
            IsChecked = true;
            ViewSheetSetModel = new ViewSheetSetModel();
            ViewSheetSet = null;
            Rule = "";
            ExportPDFSettingsModel = new ExportPDFSettingsModel();
        }

        /// <summary>
        /// Wraps an existing sheet set. IsChecked is not assigned here, so it keeps the bool
        /// dependency property default of false, unlike the parameterless constructor, which sets
        /// true.
        /// </summary>
        public LotJobSheetSet(ViewSheetSet vss)
        {
            // Created before ViewSheetSet is set, and no callback links the two, so the model is
            // not filled from vss here.
            ViewSheetSetModel = new ViewSheetSetModel();
            // vss is stored as given, including null.
            ViewSheetSet = vss;
            Rule = "";
            ExportPDFSettingsModel = new ExportPDFSettingsModel();
        }
    }
}
