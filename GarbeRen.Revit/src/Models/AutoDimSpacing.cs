/*
 * Holds per-side dimension settings for one element in a form WPF can bind to: offsets and
 * spacings for front, back, left and right as UnitViewModel objects, plus a hide-overall flag and
 * rule text per side. Each value lives in a dependency property, registered once per type in
 * static fields and wrapped by a CLR property of the same name. One constructor starts from blank
 * values. The other also reads two extensible-storage entities from the element through the
 * DataIsolation DAOs and turns stored inch lengths into display values.
 */
using System.Windows;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

public class AutoDimSpacing : DependencyObject
{
    /// <summary>
    /// A plain field, not a dependency property, so WPF bindings cannot target it and changes to it
    /// raise no notifications.
    /// </summary>
    public string? lspecfile;
    /// <summary>
    /// Registering the same name twice for this owner type throws, so each name must stay unique.
    /// The string must match the wrapper's name, because WPF resolves bindings and XAML by the
    /// registered name and calls GetValue and SetValue directly, skipping the wrapper.
    /// </summary>
    public static DependencyProperty FrontOffsetProperty = DependencyProperty.Register("FrontOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty BackOffsetProperty = DependencyProperty.Register("BackOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty LeftOffsetProperty = DependencyProperty.Register("LeftOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty RightOffsetProperty = DependencyProperty.Register("RightOffset", typeof(UnitViewModel), typeof(AutoDimSpacing));
    /// <summary>
    /// Wrappers only cast and forward, and any logic added to them would be bypassed by bindings.
    /// GetValue and SetValue check thread access, so these must be used on the thread that created
    /// the object.
    /// </summary>
    public UnitViewModel FrontOffset { get { return (UnitViewModel)GetValue(FrontOffsetProperty); } set { SetValue(FrontOffsetProperty, value); } }
    public UnitViewModel BackOffset { get { return (UnitViewModel)GetValue(BackOffsetProperty); } set { SetValue(BackOffsetProperty, value); } }
    public UnitViewModel LeftOffset { get { return (UnitViewModel)GetValue(LeftOffsetProperty); } set { SetValue(LeftOffsetProperty, value); } }
    public UnitViewModel RightOffset { get { return (UnitViewModel)GetValue(RightOffsetProperty); } set { SetValue(RightOffsetProperty, value); } }
    /// <summary>
    /// Spacing properties mirror the offset ones: same type, and a null default until a constructor
    /// assigns them.
    /// </summary>
    public static DependencyProperty FrontSpacingProperty = DependencyProperty.Register("FrontSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty BackSpacingProperty = DependencyProperty.Register("BackSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty LeftSpacingProperty = DependencyProperty.Register("LeftSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public static DependencyProperty RightSpacingProperty = DependencyProperty.Register("RightSpacing", typeof(UnitViewModel), typeof(AutoDimSpacing));
    public UnitViewModel FrontSpacing { get { return (UnitViewModel)GetValue(FrontSpacingProperty); } set { SetValue(FrontSpacingProperty, value); } }
    public UnitViewModel BackSpacing { get { return (UnitViewModel)GetValue(BackSpacingProperty); } set { SetValue(BackSpacingProperty, value); } }
    public UnitViewModel LeftSpacing { get { return (UnitViewModel)GetValue(LeftSpacingProperty); } set { SetValue(LeftSpacingProperty, value); } }
    public UnitViewModel RightSpacing { get { return (UnitViewModel)GetValue(RightSpacingProperty); } set { SetValue(RightSpacingProperty, value); } }

    /// <summary>
    /// These are registered without metadata, so an unset flag reads false and an unset rule or
    /// unit value reads null.
    /// </summary>
    public static DependencyProperty HideFrontOverallProperty = DependencyProperty.Register("HideFrontOverall", typeof(bool), typeof(AutoDimSpacing));
    public static DependencyProperty HideBackOverallProperty = DependencyProperty.Register("HideBackOverall", typeof(bool), typeof(AutoDimSpacing));
    public static DependencyProperty HideLeftOverallProperty = DependencyProperty.Register("HideLeftOverall", typeof(bool), typeof(AutoDimSpacing));
    public static DependencyProperty HideRightOverallProperty = DependencyProperty.Register("HideRightOverall", typeof(bool), typeof(AutoDimSpacing));
    public bool HideFrontOverall { get { return (bool)GetValue(HideFrontOverallProperty); } set { SetValue(HideFrontOverallProperty, value); } }
    public bool HideBackOverall { get { return (bool)GetValue(HideBackOverallProperty); } set { SetValue(HideBackOverallProperty, value); } }
    public bool HideLeftOverall { get { return (bool)GetValue(HideLeftOverallProperty); } set { SetValue(HideLeftOverallProperty, value); } }
    public bool HideRightOverall { get { return (bool)GetValue(HideRightOverallProperty); } set { SetValue(HideRightOverallProperty, value); } }

    /// <summary>
    /// Rule properties hold free text per side; nothing in this class interprets it.
    /// </summary>
    public static DependencyProperty HideFrontOverallRuleProperty = DependencyProperty.Register("HideFrontOverallRule", typeof(string), typeof(AutoDimSpacing));
    public static DependencyProperty HideBackOverallRuleProperty = DependencyProperty.Register("HideBackOverallRule", typeof(string), typeof(AutoDimSpacing));
    public static DependencyProperty HideLeftOverallRuleProperty = DependencyProperty.Register("HideLeftOverallRule", typeof(string), typeof(AutoDimSpacing));
    public static DependencyProperty HideRightOverallRuleProperty = DependencyProperty.Register("HideRightOverallRule", typeof(string), typeof(AutoDimSpacing));
    public string HideFrontOverallRule { get { return (string)GetValue(HideFrontOverallRuleProperty); } set { SetValue(HideFrontOverallRuleProperty, value); } }
    public string HideBackOverallRule { get { return (string)GetValue(HideBackOverallRuleProperty); } set { SetValue(HideBackOverallRuleProperty, value); } }
    public string HideLeftOverallRule { get { return (string)GetValue(HideLeftOverallRuleProperty); } set { SetValue(HideLeftOverallRuleProperty, value); } }
    public string HideRightOverallRule { get { return (string)GetValue(HideRightOverallRuleProperty); } set { SetValue(HideRightOverallRuleProperty, value); } }
    /// <summary>
    /// Builds blank settings. Rules become empty strings rather than the registered null default,
    /// and each offset and spacing gets its own UnitViewModel, so no two sides share an instance.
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
    /// Loads settings saved on elem. All eight UnitViewModels are created before any storage is
    /// read, so sides with no saved data still have a non-null model.
    /// </summary>
    public AutoDimSpacing(Element elem, string _lspecfile, Document doc)
    {
        FrontOffset = new UnitViewModel(doc);
        BackOffset = new UnitViewModel(doc);
        LeftOffset = new UnitViewModel(doc);
        RightOffset = new UnitViewModel(doc);
        FrontSpacing = new UnitViewModel(doc);
        BackSpacing = new UnitViewModel(doc);
        LeftSpacing = new UnitViewModel(doc);
        RightSpacing = new UnitViewModel(doc);

        // Two schemas are read separately, one for the lengths and one for the hide flags and
        // rules, so an element can carry either, both or neither.
        var dao = ElementDaoFactory.Create(elem);
        var schema = SchemaProvider.AutoDimSpacingSchema();
        var schema_hide = SchemaProvider.ExtAutoDimHideOverallSchema();
        var entityDao = dao.GetEntity(schema);
        var entityDaoHide = dao.GetEntity(schema_hide);
        lspecfile = _lspecfile;
        // When the spacing entity is absent, the UnitViewModels keep whatever value
        // UnitViewModel(doc) gives them.
        if (entityDao.IsValid())
        {
            // Each length is read in inches and stored briefly in UserInputTypeDouble. It is then
            // overwritten with the display value from ConverterUnit, using doc.DisplayUnitSystem
            // and millimeters. Both writes go through the same setter, so the two steps must stay
            // in this order.
            FrontOffset.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "FrontOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            FrontOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(FrontOffset.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            BackOffset.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "BackOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            BackOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(BackOffset.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            LeftOffset.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "LeftOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            LeftOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(LeftOffset.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            RightOffset.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "RightOffset"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            RightOffset.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(RightOffset.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);


            // Spacings follow the same inch-to-display pattern as the offsets, and their storage
            // field names equal the property names.
            FrontSpacing.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "FrontSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            FrontSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(FrontSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            BackSpacing.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "BackSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            BackSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(BackSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            LeftSpacing.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "LeftSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            LeftSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(LeftSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            RightSpacing.UserInputTypeDouble = entityDao.Get<double>(FieldFactory.CreateField(schema, "RightSpacing"), MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches));
            RightSpacing.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(RightSpacing.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
        }

        // The hide schema's field names, such as HideFront and HideFrontRule, differ from the
        // property names, so renaming either side means updating this mapping.
        if (entityDaoHide.IsValid())
        {
            HideFrontOverall = entityDaoHide.Get<bool>(FieldFactory.CreateField(schema_hide, "HideFront"));
            HideBackOverall = entityDaoHide.Get<bool>(FieldFactory.CreateField(schema_hide, "HideBack"));
            HideLeftOverall = entityDaoHide.Get<bool>(FieldFactory.CreateField(schema_hide, "HideLeft"));
            HideRightOverall = entityDaoHide.Get<bool>(FieldFactory.CreateField(schema_hide, "HideRight"));
            // Rule strings are copied as stored, with no trimming or check.
            HideFrontOverallRule = entityDaoHide.Get<string>(FieldFactory.CreateField(schema_hide, "HideFrontRule"));
            HideBackOverallRule = entityDaoHide.Get<string>(FieldFactory.CreateField(schema_hide, "HideBackRule"));
            HideLeftOverallRule = entityDaoHide.Get<string>(FieldFactory.CreateField(schema_hide, "HideLeftRule"));
            HideRightOverallRule = entityDaoHide.Get<string>(FieldFactory.CreateField(schema_hide, "HideRightRule"));
        }
        else
        {
            // Without a hide entity, the rules are reset to empty strings as in the blank
            // constructor, while the four flags stay at their registered default of false.
            HideFrontOverallRule = "";
            HideBackOverallRule = "";
            HideLeftOverallRule = "";
            HideRightOverallRule = "";
        }
    }
}
