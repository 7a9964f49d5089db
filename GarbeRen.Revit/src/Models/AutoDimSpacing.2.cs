/*
 * Holds the offsets, spacings and overall-hide settings for four sides (front, back, left, right)
 * in a form a WPF view can bind to. An instance can start blank or be loaded from an element's
 * extensible storage. Each side gets its own UnitViewModel for its offset and for its spacing,
 * plus a hide flag and a rule string. The element constructor reads two schema entities through an
 * element DAO: eight lengths read in inches, each converted to a display value by ConverterUnit,
 * and four flags with four rule strings. Every value lives in a dependency property, so the object
 * belongs to the thread that created it.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Deriving from DependencyObject gives bindings change notification through SetValue; it also
    /// means GetValue or SetValue called from a thread other than the creating one throws.
    /// </summary>
    public class AutoDimSpacing : DependencyObject
    {
        /// <summary>
        /// A plain public field rather than a dependency property, so bindings to it get no change
        /// notification; both constructors copy it from their argument unchecked.
        /// </summary>
        public string lspecfile;

        /// <summary>
        /// Registered without metadata, so each of the eight UnitViewModel properties is null until
        /// a constructor assigns it; the registered name must stay equal to the CLR property name
        /// for XAML and bindings to resolve it.
        /// </summary>
        public static readonly DependencyProperty FrontOffsetProperty =
            DependencyProperty.Register("FrontOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty BackOffsetProperty =
            DependencyProperty.Register("BackOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty LeftOffsetProperty =
            DependencyProperty.Register("LeftOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty RightOffsetProperty =
            DependencyProperty.Register("RightOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty FrontSpacingProperty =
            DependencyProperty.Register("FrontSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty BackSpacingProperty =
            DependencyProperty.Register("BackSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty LeftSpacingProperty =
            DependencyProperty.Register("LeftSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
        public static readonly DependencyProperty RightSpacingProperty =
            DependencyProperty.Register("RightSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));

        /// <summary>
        /// The four hide flags default to false, and they stay false when the element has no valid
        /// hide-overall entity.
        /// </summary>
        public static readonly DependencyProperty HideFrontOverallProperty =
            DependencyProperty.Register("HideFrontOverall", typeof(bool), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideBackOverallProperty =
            DependencyProperty.Register("HideBackOverall", typeof(bool), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideLeftOverallProperty =
            DependencyProperty.Register("HideLeftOverall", typeof(bool), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideRightOverallProperty =
            DependencyProperty.Register("HideRightOverall", typeof(bool), typeof(AutoDimSpacing));
        /// <summary>
        /// The rule strings default to null, not empty, which is why both constructors assign ""
        /// unless stored values are read.
        /// </summary>
        public static readonly DependencyProperty HideFrontOverallRuleProperty =
            DependencyProperty.Register("HideFrontOverallRule", typeof(string), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideBackOverallRuleProperty =
            DependencyProperty.Register("HideBackOverallRule", typeof(string), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideLeftOverallRuleProperty =
            DependencyProperty.Register("HideLeftOverallRule", typeof(string), typeof(AutoDimSpacing));
        public static readonly DependencyProperty HideRightOverallRuleProperty =
            DependencyProperty.Register("HideRightOverallRule", typeof(string), typeof(AutoDimSpacing));

        /// <summary>
        /// These wrappers only call GetValue and SetValue; WPF bindings set the dependency property
        /// directly and bypass them, so logic added to a setter would not run on binding updates.
        /// </summary>
        public UnitViewModel FrontOffset
        {
            get { return (UnitViewModel)GetValue(FrontOffsetProperty); }
            set { SetValue(FrontOffsetProperty, value); }
        }

        public UnitViewModel BackOffset
        {
            get { return (UnitViewModel)GetValue(BackOffsetProperty); }
            set { SetValue(BackOffsetProperty, value); }
        }

        public UnitViewModel LeftOffset
        {
            get { return (UnitViewModel)GetValue(LeftOffsetProperty); }
            set { SetValue(LeftOffsetProperty, value); }
        }

        public UnitViewModel RightOffset
        {
            get { return (UnitViewModel)GetValue(RightOffsetProperty); }
            set { SetValue(RightOffsetProperty, value); }
        }

        public UnitViewModel FrontSpacing
        {
            get { return (UnitViewModel)GetValue(FrontSpacingProperty); }
            set { SetValue(FrontSpacingProperty, value); }
        }

        public UnitViewModel BackSpacing
        {
            get { return (UnitViewModel)GetValue(BackSpacingProperty); }
            set { SetValue(BackSpacingProperty, value); }
        }

        public UnitViewModel LeftSpacing
        {
            get { return (UnitViewModel)GetValue(LeftSpacingProperty); }
            set { SetValue(LeftSpacingProperty, value); }
        }

        public UnitViewModel RightSpacing
        {
            get { return (UnitViewModel)GetValue(RightSpacingProperty); }
            set { SetValue(RightSpacingProperty, value); }
        }

        /// <summary>
        /// Unboxing to bool always succeeds here because the property is registered as bool with a
        /// false default, so GetValue cannot return null for it.
        /// </summary>
        public bool HideFrontOverall
        {
            get { return (bool)GetValue(HideFrontOverallProperty); }
            set { SetValue(HideFrontOverallProperty, value); }
        }

        public bool HideBackOverall
        {
            get { return (bool)GetValue(HideBackOverallProperty); }
            set { SetValue(HideBackOverallProperty, value); }
        }

        public bool HideLeftOverall
        {
            get { return (bool)GetValue(HideLeftOverallProperty); }
            set { SetValue(HideLeftOverallProperty, value); }
        }

        public bool HideRightOverall
        {
            get { return (bool)GetValue(HideRightOverallProperty); }
            set { SetValue(HideRightOverallProperty, value); }
        }

        /// <summary>
        /// The (string) cast accepts null, so a null assigned through SetValue reads back as null
        /// instead of throwing.
        /// </summary>
        public string HideFrontOverallRule
        {
            get { return (string)GetValue(HideFrontOverallRuleProperty); }
            set { SetValue(HideFrontOverallRuleProperty, value); }
        }

        public string HideBackOverallRule
        {
            get { return (string)GetValue(HideBackOverallRuleProperty); }
            set { SetValue(HideBackOverallRuleProperty, value); }
        }

        public string HideLeftOverallRule
        {
            get { return (string)GetValue(HideLeftOverallRuleProperty); }
            set { SetValue(HideLeftOverallRuleProperty, value); }
        }

        public string HideRightOverallRule
        {
            get { return (string)GetValue(HideRightOverallRuleProperty); }
            set { SetValue(HideRightOverallRuleProperty, value); }
        }

        /// <summary>
        /// Builds a blank set: the rules become "", the hide flags keep their false default, and
        /// each of the eight length properties gets its own new UnitViewModel, so no two of them
        /// share an instance.
        /// </summary>
        public AutoDimSpacing(string _lspecfile, Document doc)
        {
            lspecfile = _lspecfile;
            HideFrontOverallRule = "";
            HideBackOverallRule = "";
            HideLeftOverallRule = "";
            HideRightOverallRule = "";
            FrontOffset = new UnitViewModel(doc);
            BackOffset = new UnitViewModel(doc);
            LeftOffset = new UnitViewModel(doc);
            RightOffset = new UnitViewModel(doc);
            FrontSpacing = new UnitViewModel(doc);
            BackSpacing = new UnitViewModel(doc);
            LeftSpacing = new UnitViewModel(doc);
            RightSpacing = new UnitViewModel(doc);
        }

        /// <summary>
        /// Loads the settings stored on elem; a group whose entity is not valid keeps this
        /// constructor's defaults. Example: with no valid hide-overall entity, all four rules end
        /// as "" and all four flags stay false, the same as the blank constructor leaves them.
        /// </summary>
        public AutoDimSpacing(Element elem, string _lspecfile, Document doc)
        {
            // The view models must exist before the storage block below writes their
            // UserInputTypeDouble; moving these lines after it would dereference the null default
            // and throw NullReferenceException.
            FrontOffset = new UnitViewModel(doc);
            BackOffset = new UnitViewModel(doc);
            LeftOffset = new UnitViewModel(doc);
            RightOffset = new UnitViewModel(doc);
            FrontSpacing = new UnitViewModel(doc);
            BackSpacing = new UnitViewModel(doc);
            LeftSpacing = new UnitViewModel(doc);
            RightSpacing = new UnitViewModel(doc);
            // Each field below is built from one of these two schemas plus a literal name, so the
            // names must match the fields those schemas define.
            var elemDao = ElementDaoFactory.Create(elem);
            var autoDimSpacingSchema = GarbeRen.DataIsolation.SchemaProvider.AutoDimSpacingSchema();
            var hideOverallSchema = GarbeRen.DataIsolation.SchemaProvider.ExtAutoDimHideOverallSchema();
            // The result is not null-checked; IsValid below decides whether any of its fields are
            // read.
            var autoDimSpacingEntity = elemDao.GetEntity(autoDimSpacingSchema);
            var hideOverallEntity = elemDao.GetEntity(hideOverallSchema);

            lspecfile = _lspecfile;
            // Each length is read in two steps: Get<double> asks for the field in inches (the unit
            // passed as a DTO from the ForgeTypeId mapper), then FromInchesToDisplayDouble
            // replaces that value, given the document's DisplayUnitSystem and millimeters.
            if (autoDimSpacingEntity.IsValid())
            {
                // Example: if the field reads 10 inches, UserInputTypeDouble holds 10 until the
                // next line overwrites it with ConverterUnit's result for 10, so only the
                // converted value remains.
                FrontOffset.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "FrontOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                FrontOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(FrontOffset.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                BackOffset.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "BackOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                BackOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(BackOffset.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                LeftOffset.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "LeftOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                LeftOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(LeftOffset.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                RightOffset.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "RightOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                RightOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(RightOffset.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                // Spacings use the same read-then-convert pair as the offsets, with each field
                // name equal to its property name.
                FrontSpacing.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "FrontSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                FrontSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(FrontSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                BackSpacing.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "BackSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                BackSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(BackSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                LeftSpacing.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "LeftSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                LeftSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(LeftSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
                RightSpacing.UserInputTypeDouble = autoDimSpacingEntity.Get<double>(FieldFactory.CreateField(autoDimSpacingSchema, "RightSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(Autodesk.Revit.DB.UnitTypeId.Inches));
                RightSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(RightSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
            }
            // The hide-overall fields use shorter names (HideFront, HideFrontRule) than the
            // properties they fill, so renaming a property leaves these strings untouched, but a
            // schema change must be mirrored here.
            if (hideOverallEntity.IsValid())
            {
                HideFrontOverall = hideOverallEntity.Get<bool>(FieldFactory.CreateField(hideOverallSchema, "HideFront"));
                HideBackOverall = hideOverallEntity.Get<bool>(FieldFactory.CreateField(hideOverallSchema, "HideBack"));
                HideLeftOverall = hideOverallEntity.Get<bool>(FieldFactory.CreateField(hideOverallSchema, "HideLeft"));
                HideRightOverall = hideOverallEntity.Get<bool>(FieldFactory.CreateField(hideOverallSchema, "HideRight"));
                // Rule strings are taken exactly as stored, with no conversion and no substitution
                // of a default.
                HideFrontOverallRule = hideOverallEntity.Get<string>(FieldFactory.CreateField(hideOverallSchema, "HideFrontRule"));
                HideBackOverallRule = hideOverallEntity.Get<string>(FieldFactory.CreateField(hideOverallSchema, "HideBackRule"));
                HideLeftOverallRule = hideOverallEntity.Get<string>(FieldFactory.CreateField(hideOverallSchema, "HideLeftRule"));
                HideRightOverallRule = hideOverallEntity.Get<string>(FieldFactory.CreateField(hideOverallSchema, "HideRightRule"));
            }
            else
            {
                // Without a valid entity the rules are set to "" instead of keeping the null
                // registration default; the flags need no assignment because they already default
                // to false.
                HideFrontOverallRule = "";
                HideBackOverallRule = "";
                HideLeftOverallRule = "";
                HideRightOverallRule = "";
            }
        }
    }
}
