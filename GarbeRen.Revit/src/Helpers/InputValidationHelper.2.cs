/*
 * Provides static helpers: a text-input handler that accepts typed text only when the resulting
 * text parses as an integer, and a guarded field read from an entity.
 */
using System;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.DataIsolation.Interfaces;
using TextBox = System.Windows.Controls.TextBox;

namespace GarbeRen.Revit.Helpers;

public sealed class InputValidationHelper
{
    public static void RestrictToIntegerInput(object sender, TextCompositionEventArgs e)
    {
        if (sender is not TextBox textBox)
        {
            e.Handled = true;
            return;
        }

        var currentText = textBox.Text;
        var caretIndex = textBox.SelectionStart;
        var selectionLength = textBox.SelectionLength;

        // Builds the text as it would be after the typed text replaces the current selection.
        var newTextAfterInput = currentText.Substring(0, caretIndex) + e.Text + currentText.Substring(caretIndex + selectionLength);

        // A lone "-" fails int.TryParse, so a leading minus is allowed explicitly.
        if (e.Text == "-" && caretIndex == 0 && !currentText.StartsWith("-"))
        {
            e.Handled = false;
            return;
        }

        // Setting Handled to true rejects the input, e.g. "2147483648" overflows int.
        e.Handled = !int.TryParse(newTextAfterInput, out _);
    }

    public static T? GetFieldValue<T>(IEntityDao ent, string fieldName)
    {
        // A null or invalid entity yields default(T) without calling Get.
        if (ent == null || !ent.IsValid())
            return default;
        return ent.Get<T>(fieldName);
    }
}
