/*
 * Wraps a WallType for binding, together with an auto-dimension mode read from schema data stored
 * on the type. The constructor starts with a placeholder mode of ("", -1) and with both checkboxes
 * false. When the type has a valid entity for the IntAutoDimWallMode schema, it reads the entity's
 * integer "Value" field, turns that number into an enum name and number pair, and marks the
 * project-level checkbox. IsCheckedViewLevel is not touched here.
 */
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class WallTypeModel : DependencyObject
    {
        public static DependencyProperty WallTypeProperty = DependencyProperty.Register("WallType", typeof(WallType), typeof(WallTypeModel));

        public static readonly DependencyProperty IntAutoDimWallModeProperty =
            DependencyProperty.Register("IntAutoDimWallMode", typeof(EnumModel), typeof(WallTypeModel));

        public static DependencyProperty IsCheckedProjectLevelProperty = DependencyProperty.Register("IsCheckedProjectLevel", typeof(bool), typeof(WallTypeModel));
        public static DependencyProperty IsCheckedViewLevelProperty = DependencyProperty.Register("IsCheckedViewLevel", typeof(bool), typeof(WallTypeModel));

        public WallType WallType
        {
            get => (WallType)GetValue(WallTypeProperty);
            set => SetValue(WallTypeProperty, value);
        }

        public EnumModel IntAutoDimWallMode
        {
            get
            {
                return (EnumModel)GetValue(IntAutoDimWallModeProperty);
            }

            set
            {
                SetValue(IntAutoDimWallModeProperty, value);
            }
        }

        public bool IsCheckedProjectLevel
        {
            get => (bool)Conversions.ToBoolean(GetValue(IsCheckedProjectLevelProperty));
            set => SetValue(IsCheckedProjectLevelProperty, value);
        }

        public bool IsCheckedViewLevel
        {
            get => (bool)Conversions.ToBoolean(GetValue(IsCheckedViewLevelProperty));
            set => SetValue(IsCheckedViewLevelProperty, value);
        }

        public WallTypeModel(WallType _type)
        {
            WallType = _type;
            // The placeholder number -1 marks that no mode is stored; it remains whenever the
            // entity is not valid.
            IntAutoDimWallMode = new EnumModel("", -1);
            var SchemaWallXData = SchemaProvider.IntAutoDimWallModeSchema();
            var dao = ElementDaoFactory.Create(_type);
            var entDao = dao.GetEntity(SchemaWallXData);
            if(entDao.IsValid())
            {
                var field = FieldFactory.CreateField(SchemaWallXData, "Value");
                // Casting an int to an enum never fails. A stored number with no matching member
                // still casts, and ToString then gives its digits, so 7 becomes "7".
                var value = (IntAutoDimWallMode)entDao.Get<int>(field);
                IntAutoDimWallMode = new EnumModel(value.ToString(), (int)value);
                // IsCheckedProjectLevel turns true only when a stored mode was found on the type.
                IsCheckedProjectLevel = true;
            }
        }
    }
}
