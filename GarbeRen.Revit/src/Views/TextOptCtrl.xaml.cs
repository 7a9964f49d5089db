/*
 * Code-behind for a text option editor control whose DataContext is a TextOptCond. When
 * replace-text is checked and no text has been entered yet, it prefills the text with the trimmed
 * text that every selected TextNote shares, and unchecking clears the text. A rule command opens a
 * RuleBuilder dialog seeded with the condition's rule and with the option groups read from the
 * host window's lspecFile. The rebuilt rule string is written back only if the dialog is
 * confirmed.
 */
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for TextOptCtrl.xaml
    /// </summary>
    public partial class TextOptCtrl : UserControl
    {
        private void ReplaceText_Checked(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("TextOptCtrl.ReplaceText_Checked");
            
            // Only a TextOptCond DataContext is handled; with any other DataContext the handler
            // does nothing.
            if (DataContext is TextOptCond cond)
            {
                if (cond.ReplaceText)
                {
                    // Text the user already typed is kept, so the prefill happens only for null or
                    // empty text.
                    if (string.IsNullOrEmpty(cond.Text))
                    {
                        // The first element is the reference value, so Elems must hold at least
                        // one element, and every element must be a TextNote because the loop casts
                        // each one.
                        var elem = cond.TextOpt.Elems[0] as Autodesk.Revit.DB.TextNote;
                        string str = elem.Text.Trim();
                        foreach (Autodesk.Revit.DB.TextNote item in cond.TextOpt.Elems)
                        {
                            // With "A " and "A", both trim to "A" and the text becomes "A". With
                            // "A" and "B" the texts differ, so the text is left empty and the
                            // method returns early.
                            if (item.Text.Trim() != str)
                            {
                                cond.Text = "";
                                return;
                            }
                        }
                        cond.Text = str;
                    }
                }
                else
                {
                    cond.Text = "";
                }
            }
        }

        public System.Windows.Input.ICommand RuleBuilderCommand
        {
            get
            {
                // Each get builds a new RelayCommand, and the command parameter is cast to
                // TextOptCond, so the binding must pass one.
                return new RelayCommand(new System.Action<object>(o => this.RuleBuilderCommand_Execute((TextOptCond)o)), new System.Predicate<object>(this.RuleBuilderCommand_CanExecute));
            }
        }

        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RuleBuilderCommand_Execute(TextOptCond cond)
        {
			Logger.LogDebug("TextOptCtrl.RuleBuilderCommand_Execute");
			
            // The host window must be an EditTextOpt, because its lspecFile supplies both the rule
            // parsing and the option groups.
            string fname = (Window.GetWindow(this) as EditTextOpt).lspecFile;
            RuleBuilder rb = new RuleBuilder(fname);
            rb.Rule = new OptRule(fname, cond.Rule);
            rb.OptGroups = GarbeRenXml.GetOptGroups(fname);
            if (rb.ShowDialog() == true)
            {
                cond.Rule = rb.Rule.GetRuleString();
            }
            // Focus goes back to the rule text box whether the dialog was accepted or cancelled.
            tbRule.Focus();
        }

        public TextOptCtrl()
        {
            this.InitializeComponent();
        }
    }
}
