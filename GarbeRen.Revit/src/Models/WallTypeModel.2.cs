/*
 * Wraps a wall type together with a wall-mode setting stored in extensible storage, read through
 * the DataIsolation DAO layer. The constructor first sets a placeholder mode, then gets the
 * schema, wraps the type in an element DAO and asks it for the entity under that schema. When the
 * entity is valid, the integer field "Value" is cast to IntAutoDimWallMode and stored as an
 * EnumModel holding its text and number, and IsCheckedProjectLevel is set to true. Otherwise the
 * placeholder stays and both check flags remain false.
 */
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit.Models
{
    public class WallTypeModel : DependencyObject
    {

        public WallType WallType
        {
            get { return (WallType)GetValue(WallTypeProperty); }
            set { SetValue(WallTypeProperty, value); }
        }

        public static DependencyProperty WallTypeProperty = DependencyProperty.Register("WallType", typeof(WallType), typeof(WallTypeModel));

        public static readonly DependencyProperty IntAutoDimWallModeProperty = DependencyProperty.Register("IntAutoDimWallMode", typeof(EnumModel), typeof(WallTypeModel));
        public EnumModel IntAutoDimWallMode
        {
            get { return (EnumModel)GetValue(IntAutoDimWallModeProperty); }
            set { SetValue(IntAutoDimWallModeProperty, value); }
        }

        public static DependencyProperty IsCheckedProjectLevelProperty = DependencyProperty.Register("IsCheckedProjectLevel", typeof(bool), typeof(WallTypeModel));
        public bool IsCheckedProjectLevel
        {
            get { return (bool)GetValue(IsCheckedProjectLevelProperty); }
            set { SetValue(IsCheckedProjectLevelProperty, value); }
        }

        public static DependencyProperty IsCheckedViewLevelProperty = DependencyProperty.Register("IsCheckedViewLevel", typeof(bool), typeof(WallTypeModel));
        public bool IsCheckedViewLevel
        {
            get { return (bool)GetValue(IsCheckedViewLevelProperty); }
            set { SetValue(IsCheckedViewLevelProperty, value); }
        }


        public WallTypeModel(WallType _type)
        {
            WallType = _type;
            // The pair of empty text and -1 is what callers see when the type has no valid stored
            // entity.
            this.IntAutoDimWallMode = new EnumModel("", -1);

            SchemaDto sch = SchemaProvider.IntAutoDimWallModeSchema();
            IElementDao e = ElementDaoFactory.Create(_type);
            IEntityDao en = e.GetEntity(sch);

            if (en.IsValid())
            {
                FieldDto f = FieldFactory.CreateField(sch, "Value");
                // A C# int-to-enum cast accepts any value. For a stored 7 that matches no member,
                // ToString gives "7", so the result is EnumModel("7", 7).
                IntAutoDimWallMode v = (IntAutoDimWallMode)en.Get<int>(f);

                this.IntAutoDimWallMode = new EnumModel(v.ToString(), (int)v);
                // Only the project-level flag is set from storage. IsCheckedViewLevel is left at
                // false.
                IsCheckedProjectLevel = true;
            }
        }

    }
}
