/*
 * Turns a Revit element into a display label for WPF bindings. Element types show their family
 * name and type name joined by ": ", and nested family type references show their own family and
 * type names. Any other element shows its plain name. Null, non-elements and any exception give an
 * empty string, and converting back always yields null.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters;
public class ElemToDisplayNameConverter : System.Windows.Data.IValueConverter
{

     #region IValueConverter Members

    object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {

        try
        {
            if (value != null && value is Autodesk.Revit.DB.Element)
            {
                var elem = (Autodesk.Revit.DB.Element)value;
                if (elem is Autodesk.Revit.DB.ElementType)
                    return ((Autodesk.Revit.DB.ElementType)elem).FamilyName + ": " + elem.Name;
                else if (elem.GetType() == typeof(Autodesk.Revit.DB.NestedFamilyTypeReference))
                {
                    var nestRef = (Autodesk.Revit.DB.NestedFamilyTypeReference)elem;
                    return nestRef.FamilyName + ": " + nestRef.TypeName;
                }
                else
                    return elem.Name;

            }

        }
        catch (Exception)
        {
            return "";
        }

        return "";
    }

    public object ConvertBack(object value, Type targetType,
       object parameter,
       System.Globalization.CultureInfo culture)
    {
        return null;
    }

    #endregion
}
