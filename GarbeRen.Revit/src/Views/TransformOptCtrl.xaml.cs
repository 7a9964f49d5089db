/*
 * Code-behind for a transform option editor control bound to a TransformOptCond, exposing commands
 * for the rule, translate, rotate and mirror settings. Turning translate, rotate or mirror off
 * resets that part's values to zero, null or false. Picking rotate or mirror planes, and
 * refreshing labels, is handed to Revit rather than done in WPF. Each of these stores a request
 * kind, plus the condition where needed, on the option's shared m_Handler and then raises
 * m_ExEvent. In a modal host window that hand-off is refused. Under metric display units, the text
 * boxes hooked to the preview handler accept only integer input.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Xml.Linq;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for TransformOptCtrl.xaml
    /// </summary>
    public partial class TransformOptCtrl : UserControl
    {
        /// <summary>
        /// Focus loss on the rule box is only logged and changes nothing.
        /// </summary>
        private void tbRule_LostFocus(object sender, RoutedEventArgs e)
        {
			Logger.LogDebug("TransformOptCtrl.tbRule_LostFocus");
        }

        /// <summary>
        /// Asks Revit to refresh labels through the shared handler and event. cond is set to null
        /// because this request carries no condition.
        /// </summary>
        private void RefreshLabels(TransformOptCond cond)
        {
			Logger.LogDebug("TransformOptCtrl.RefreshLabels");
			
            // Only a modeless EditTransformOpt raises the event; in a modal host window the
            // refresh is skipped without notice.
            if (!(Window.GetWindow(this) as EditTransformOpt).IsModalDialog)
            {
                // The handler's fields are filled in before Raise so they are in place when the
                // event is handled.
                cond.TransformOpt.m_Handler.cond = null;
                cond.TransformOpt.m_Handler.request = EditTransOptRequest.RefreshLabels;
                cond.TransformOpt.m_ExEvent.Raise();
            }
        }

        public System.Windows.Input.ICommand RuleBuilderCommand
        {
            get
            {
                // A new RelayCommand is built on each get, and the parameter is cast to
                // TransformOptCond, so every command binding here must pass one.
                return new RelayCommand(new System.Action<object>(o => this.RuleBuilderCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.RuleBuilderCommand_CanExecute));
            }
        }

        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RuleBuilderCommand_Execute(TransformOptCond cond)
        {
			Logger.LogDebug("TransformOptCtrl.RuleBuilderCommand_Execute");
			
            // The host window must be an EditTransformOpt, whose lspecFile feeds both the rule
            // parser and the option groups.
            string fname = (Window.GetWindow(this) as EditTransformOpt).lspecFile;
            RuleBuilder rb = new RuleBuilder(fname);
            rb.Rule = new OptRule(fname, cond.Rule);
            rb.OptGroups = GarbeRenXml.GetOptGroups(fname);
            if (rb.ShowDialog() == true)
            {
                cond.Rule = rb.Rule.GetRuleString();
            }
            // Focus returns to the rule box whether the dialog was accepted or cancelled.
            tbRule.Focus();
        }

        public System.Windows.Input.ICommand TranslateClickCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(o => this.TranslateClickCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.TranslateClickCommand_CanExecute));
            }
        }

        private bool TranslateClickCommand_CanExecute(object obj)
        {
            return true;
        }

        private void TranslateClickCommand_Execute(TransformOptCond tfoc)
        {
			Logger.LogDebug("TransformOptCtrl.TranslateClickCommand_Execute");
			
            // Translate is read as it stands when the command runs. When it is off, the X, Y and Z
            // offsets are zeroed so no earlier distance remains.
            if (!tfoc.Translate)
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
                return new RelayCommand(new System.Action<object>(o => this.RotateClickCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.RotateClickCommand_CanExecute));
            }
        }

        private bool RotateClickCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RotateClickCommand_Execute(TransformOptCond tfoc)
        {
			Logger.LogDebug("TransformOptCtrl.RotateClickCommand_Execute");
			
            // Turning rotate off clears both planes, the angle and the planes-set flag together,
            // so the flag does not claim planes that were just removed.
            if (!tfoc.Rotate)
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
                return new RelayCommand(new System.Action<object>(o => this.SetRotateAxisCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.SetRotateAxisCommand_CanExecute));
            }
        }

        private bool SetRotateAxisCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SetRotateAxisCommand_Execute(TransformOptCond cond)
        {
			Logger.LogDebug("TransformOptCtrl.SetRotateAxisCommand_Execute");
			
            // Plane picking is offered only from a modeless window; a modal one shows a warning
            // and leaves the condition untouched.
            if ((Window.GetWindow(this) as EditTransformOpt).IsModalDialog)
            {
                MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            else
            {
                // Unlike the label refresh, the condition itself goes to the handler along with
                // the SelRotatePlanes request.
                cond.TransformOpt.m_Handler.cond = cond;
                cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelRotatePlanes;
                cond.TransformOpt.m_ExEvent.Raise();
            }
        }

        public System.Windows.Input.ICommand MirrorClickCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(o => this.MirrorClickCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.MirrorClickCommand_CanExecute));
            }
        }

        private bool MirrorClickCommand_CanExecute(object obj)
        {
            return true;
        }

        private void MirrorClickCommand_Execute(TransformOptCond tfoc)
        {
			Logger.LogDebug("TransformOptCtrl.MirrorClickCommand_Execute");
			
            if (!tfoc.Mirror)
            {
                // Turning mirror off drops the plane and its set flag together, in the same way
                // rotate is reset.
                tfoc.MirrorPlane = null;
                tfoc.MirrorPlaneSet = false;
            }
        }

        public System.Windows.Input.ICommand SetMirrorAxisCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(o => this.SetMirrorAxisCommand_Execute((TransformOptCond)o)), new System.Predicate<object>(this.SetMirrorAxisCommand_CanExecute));
            }
        }

        private bool SetMirrorAxisCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SetMirrorAxisCommand_Execute(TransformOptCond cond)
        {
			Logger.LogDebug("TransformOptCtrl.SetMirrorAxisCommand_Execute");
			
            if ((Window.GetWindow(this) as EditTransformOpt).IsModalDialog)
            {
                MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            else
            {
                // Same hand-off as the rotate axis, but with the SelMirrorPlane request.
                cond.TransformOpt.m_Handler.cond = cond;
                cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelMirrorPlane;
                cond.TransformOpt.m_ExEvent.Raise();
            }
        }

        public TransformOptCtrl()
        {
            this.InitializeComponent();
        }

        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // Input is left unrestricted when the control is not bound to a TransformOptCond.
            if (!(this.DataContext is TransformOptCond tfoc))
                return;

            // The unit system comes from the document held by X. Metric display limits typing to
            // integers, while other unit systems are not restricted here.
            if (tfoc.X.doc.DisplayUnitSystem == Autodesk.Revit.DB.DisplayUnit.METRIC)
                InputValidationHelper.RestrictToIntegerInput(sender, e);
        }
    }
}
