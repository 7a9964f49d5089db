/*
 * A WPF user control edits a transform option condition. Its commands zero or clear the translate,
 * rotate and mirror values when those options are off, open the rule builder, and request rotate
 * or mirror plane picks in Revit. Revit work goes through an external-event handler held by the
 * condition's TransformOpt. The code first sets the handler's cond and request, then raises the
 * event, so the handler runs the request when Revit processes it. These requests are not raised
 * while the hosting EditTransformOpt window is modal, and imperial documents limit numeric input
 * to integers.
 */
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for TransformOptCtrl.xaml
    /// </summary>
    public partial class TransformOptCtrl : UserControl
    {
        public TransformOptCtrl()
        {
            InitializeComponent();
        }

        private void tbRule_LostFocus(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(nameof(TransformOptCtrl) + "." + nameof(tbRule_LostFocus));
        }

        /// <summary>
        /// Asks the external-event handler to refresh labels. No condition goes with this request,
        /// so cond is set to null.
        /// </summary>
        private void RefreshLabels(TransformOptCond tf)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(RefreshLabels)}");
            // The cast requires the host window to be an EditTransformOpt; while it is shown
            // modally, no refresh request is raised.
            if (((EditTransformOpt)Window.GetWindow(this)).IsModalDialog)
            {
                return;
            }
            // The handler's cond and request must both be set before Raise, so the handler acts on
            // this request and not on values left by an earlier one.
            tf.TransformOpt.m_Handler.cond = null;
            tf.TransformOpt.m_Handler.request = EditTransOptRequest.RefreshLabels;
            tf.TransformOpt.m_ExEvent.Raise();
        }

        
        
        /////////////////   Rule Builder   /////////////////

        public System.Windows.Input.ICommand RuleBuilderCommand
        {
            get
            {
                // Each read of this property builds a new RelayCommand. The command parameter is
                // cast to TransformOptCond, so the binding must pass the condition as the
                // parameter.
                return new Helpers.RelayCommand(
                    a0 => this.RuleBuilderCommand_Execute((TransformOptCond)a0),
                    this.RuleBuilderCommand_CanExecute);
            }
        }
        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }
        private void RuleBuilderCommand_Execute(TransformOptCond cond)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            // The lspec file path comes from the hosting EditTransformOpt window and feeds both
            // the rule parsing and the option groups.
            string lspecFile =
                ((EditTransformOpt)Window.GetWindow(this)).lspecFile;
            Common.Views.RuleBuilder rb = new(lspecFile);
            rb.Rule =
                new Common.Models.OptRule(lspecFile, cond.Rule);
            rb.OptGroups =
                Common.GarbeRenXml.GetOptGroups(lspecFile);
            // OK stores the dialog's rule as a string; cancelling leaves cond.Rule unchanged.
            if (rb.ShowDialog() == true)
            {
                cond.Rule = rb.Rule.GetRuleString();
            }
            this.tbRule.Focus();
        }


        
        /////////////////   Translate Settings   /////////////////
        public System.Windows.Input.ICommand TranslateClickCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.TranslateClickCommand_Execute((TransformOptCond)a0),
                    this.TranslateClickCommand_CanExecute);
            }
        }
        private bool TranslateClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void TranslateClickCommand_Execute(TransformOptCond tfoc)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(TranslateClickCommand_Execute)}");
            // When Translate is false, the offsets are zeroed, so a disabled translation keeps no
            // earlier X, Y or Z values.
            if (tfoc.Translate == false)
            {
                tfoc.X.UserInputTypeDouble = 0;
                tfoc.Y.UserInputTypeDouble = 0;
                tfoc.Z.UserInputTypeDouble = 0;
            }
        }
        public System.Windows.Input.ICommand RotateClickCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.RotateClickCommand_Execute((TransformOptCond)a0),
                    this.RotateClickCommand_CanExecute);
            }
        }
        private bool RotateClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void RotateClickCommand_Execute(TransformOptCond tfoc)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(RotateClickCommand_Execute)}");
            // With rotation off, both picked planes are dropped, the angle is set to 0 and
            // RotatePlanesSet is cleared, so the condition holds no rotation data.
            if (tfoc.Rotate == false)
            {
                tfoc.RotatePlane1 = null;
                tfoc.RotatePlane2 = null;
                tfoc.RotateAngle = 0;
                tfoc.RotatePlanesSet = false;
            }
        }
        public System.Windows.Input.ICommand SetRotateAxisCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.SetRotateAxisCommand_Execute((TransformOptCond)a0),
                    this.SetRotateAxisCommand_CanExecute);
            }
        }
        private bool SetRotateAxisCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SetRotateAxisCommand_Execute(TransformOptCond cond)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(SetRotateAxisCommand_Execute)}");
            // In modal mode a warning is shown instead of raising the pick request.
            if (((EditTransformOpt)Window.GetWindow(this)).IsModalDialog)
            {
                System.Windows.MessageBox.Show(
                    "Function not available in current edit mode.", "GarbeRen",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Warning);
            }
            else
            {
                // Unlike RefreshLabels, the condition itself goes to the handler with the
                // plane-selection request, and both are set before Raise.
                cond.TransformOpt.m_Handler.cond = cond;
                cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelRotatePlanes;
                cond.TransformOpt.m_ExEvent.Raise();
            }
        }
        public System.Windows.Input.ICommand MirrorClickCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.MirrorClickCommand_Execute((TransformOptCond)a0),
                    this.MirrorClickCommand_CanExecute);
            }
        }
        private bool MirrorClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void MirrorClickCommand_Execute(TransformOptCond tfoc)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(MirrorClickCommand_Execute)}");
            // With mirror off, the picked plane and its set flag are both cleared.
            if (tfoc.Mirror == false)
            {
                tfoc.MirrorPlane = null;
                tfoc.MirrorPlaneSet = false;
            }
        }
        public System.Windows.Input.ICommand SetMirrorAxisCommand
        {
            get
            {
                return new Helpers.RelayCommand(
                    a0 => this.SetMirrorAxisCommand_Execute((TransformOptCond)a0),
                    this.SetMirrorAxisCommand_CanExecute);
            }
        }
        private bool SetMirrorAxisCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SetMirrorAxisCommand_Execute(TransformOptCond cond)
        {
            Logger.LogDebug($"{nameof(TransformOptCtrl)}.{nameof(SetMirrorAxisCommand_Execute)}");
            // As with rotation, modal mode shows a warning instead of requesting a plane pick.
            if (((EditTransformOpt)Window.GetWindow(this)).IsModalDialog)
            {
                System.Windows.MessageBox.Show(
                    "Function not available in current edit mode.", "GarbeRen",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Warning);
            }
            else
            {
                // This is the same handoff as for rotation, but with the mirror-plane request.
                cond.TransformOpt.m_Handler.cond = cond;
                cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelMirrorPlane;
                cond.TransformOpt.m_ExEvent.Raise();
            }
        }

        
        
        /// <summary>
        /// The unit system is read from the X value's document. With imperial display units, only
        /// integer keystrokes pass; other unit systems get no filtering here.
        /// </summary>
        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            TransformOptCond? cond = this.DataContext as TransformOptCond;
            // Without a bound transform condition, input is left unfiltered.
            if (cond == null) return;

            if (cond.X.doc.DisplayUnitSystem ==
                Autodesk.Revit.DB.DisplayUnit.IMPERIAL)
            {
                GarbeRen.Revit.Helpers.InputValidationHelper.RestrictToIntegerInput(sender, e);
            }
        }
    }
}
