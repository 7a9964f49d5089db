/*
 * A WPF user control edits a text option condition bound as its DataContext. Toggling the
 * replace-text option fills in or clears the condition's text. The rule-builder command opens a
 * modal rule dialog and writes the edited rule string back to the condition. The hosting window
 * must be an EditTextOpt, because the command reads that window's lspecFile path to build the
 * dialog's rule and option groups.
 */
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for TextOptCtrl.xaml
    /// </summary>
    public partial class TextOptCtrl : UserControl
    {
        public TextOptCtrl()
        {
            InitializeComponent();
        }

        private void ReplaceText_Checked(object sender, System.Windows.RoutedEventArgs e)
        {
            Logger.LogDebug(nameof(TextOptCtrl) + "." + nameof(ReplaceText_Checked));
            // With no bound condition there is nothing to update, so the handler stops here.
            if (DataContext is null)
            {
                return;
            }

            Models.TextOptCond cond =
                (Models.TextOptCond)DataContext;

            if (cond.ReplaceText == true)
            {
                // Text the user has already entered is kept; only an empty text is prefilled from
                // the condition's text notes.
                if (string.IsNullOrEmpty(cond.Text))
                {
                    Autodesk.Revit.DB.TextNote tn =
                        (Autodesk.Revit.DB.TextNote)cond.TextOpt.Elems[0];
                    // The first note's trimmed text is the candidate, and every note must match it
                    // after trimming, or the text stays empty. For example, notes "A " and "A"
                    // give "A", but "A" and "B" give "".
                    string condText = tn.Text.Trim();
                    foreach (Autodesk.Revit.DB.Element t in
                        cond.TextOpt.Elems)
                    {
                        if (((Autodesk.Revit.DB.TextNote)t).Text.Trim() != condText)
                        {
                            cond.Text = "";
                            return;
                        }
                    }
                    cond.Text = condText;
                }
            }
            else
            {
                // Unchecking replace-text always clears the text, whatever it held.
                cond.Text = "";
            }
        }

        /////////////////   RuleBuilder   /////////////////

        public System.Windows.Input.ICommand RuleBuilderCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.RuleBuilderCommand_Execute((Models.TextOptCond)a0),
                    this.RuleBuilderCommand_CanExecute);
            }
        }
        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }
        private void RuleBuilderCommand_Execute(Models.TextOptCond cond)
        {
            Logger.LogDebug($"{nameof(TextOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            // The cast requires the hosting window to be an EditTextOpt, which supplies the lspec
            // file path.
            string lspecFile =
                ((EditTextOpt)System.Windows.Window.GetWindow(this)).lspecFile;
            Common.Views.RuleBuilder rb = new(lspecFile);
            rb.Rule =
                new Common.Models.OptRule(lspecFile, cond.Rule);
            rb.OptGroups =
                Common.GarbeRenXml.GetOptGroups(lspecFile);
            // Only an OK result writes the rule back; cancelling leaves cond.Rule as it was.
            if (rb.ShowDialog() == true)
            {
                cond.Rule = rb.Rule.GetRuleString();
            }
            // Focus goes back to the rule text box after the dialog closes.
            this.tbRule.Focus();
        }
    }
}
