/*
 * Shows the shared text of a bound collection of text notes, or "*VARIES*" as soon as any note's
 * trimmed text differs from the first note's. Surrounding whitespace is ignored, so " Note" and
 * "Note" count as equal. A null value gives an empty string.
 */
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters;
public class ElemsToTextNoteTextConverter : System.Windows.Data.IValueConverter
{

    #region IValueConverter Members

    object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value != null)
        {
            var elems = EnumerableExtensions.ToList(value as ObservableCollection<Autodesk.Revit.DB.Element>);
            var note1 = elems[0] as Autodesk.Revit.DB.TextNote;
            string note1Txt = note1.Text.Trim();
            // The loop starts again at the first note, which matches itself, so a single-note
            // collection returns that note's text.
            foreach (Autodesk.Revit.DB.TextNote note in elems)
            {
                if (note.Text.Trim() != note1Txt)
                    return "*VARIES*";
            }

            return note1Txt;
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
