using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Helpers;

public static class InputValidationHelper
{
    /// <summary>
    /// Restricts input to integers only.
    /// </summary>
    public static void RestrictToIntegerInput(object sender, TextCompositionEventArgs e)
    {
        // Convert sender to TextBox
        if (sender is not TextBox textBox)
        {
            e.Handled = true;
            return;
        }

        // Get the text the user would have if they typed this character
        var currentText = textBox.Text;

        // Calculate what the text would be after inserting the character
        var selectionStart = textBox.SelectionStart;
        var selectionLength = textBox.SelectionLength;

        // Builds the text as it would read after the keystroke, replacing any selection. Example:
        // "12" with the caret at 1 and "5" typed gives "152".
        var newText = currentText.Substring(0, selectionStart)
                      + e.Text
                      + currentText.Substring(selectionStart + selectionLength);

        // Special case: allow a lone '-' at the start if the field doesn't already contain one
        if (e.Text == "-" && selectionStart == 0 && !currentText.StartsWith("-"))
        {
            // A lone "-" cannot parse as an int, so it is let through at position 0. A value
            // outside the int range fails the parse below and is blocked.
            e.Handled = false; // Allow this input
            return;
        }

        // Try parsing the full string as an integer
        e.Handled = !int.TryParse(newText, out _);
    }

    /// <summary>
    /// Retrieves a strongly-typed field value from an IEntityDao.
    /// Returns default(T) if the entity is null or invalid.
    /// </summary>
    /// <typeparam name="T">Expected type of the field</typeparam>
    /// <param name="ent">The entity wrapper</param>
    /// <param name="fieldName">The name of the field to retrieve</param>
    /// <returns>Field value cast to T, or default(T)</returns>
    public static T? GetFieldValue<T>(IEntityDao? ent, string fieldName)
    {
        // For a value type T this yields its default, such as 0 or false, not null.
        if (ent == null || !ent.IsValid())
            return default;

        return ent.Get<T>(fieldName);
    }
}
