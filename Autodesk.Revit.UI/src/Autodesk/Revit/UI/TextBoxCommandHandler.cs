/*
 * Serves as the command bound to a ribbon text box: it counts as executable only while the box is
 * both enabled and visible, and executing it asks the box's API wrapper to raise its enter-pressed
 * event.
 */
using Autodesk.Windows;
using System;
using System.Windows.Input;

namespace Autodesk.Revit.UI
{
    /// <summary>
    ///   This class is for providing information and behavior
    ///   between the TextBox type of RibbonItems and their bindings.
    /// </summary>
    internal class TextBoxCommandHandler : ICommand
    {
        public virtual bool CanExecute(object parameter)
        {
            RibbonTextBox ribbonTextBox = parameter as RibbonTextBox;
            // A null parameter or any object that is not a RibbonTextBox cannot execute.
            if (ribbonTextBox == null)
                return false;

            var value = ((Autodesk.Windows.RibbonItem)ribbonTextBox).IsEnabled && ((Autodesk.Windows.RibbonItem)ribbonTextBox).IsVisible;
            GC.KeepAlive(this);

            return (bool)value;
        }

        public virtual void Execute(object parameter)
        {
            RibbonTextBox ribbonTextBox = parameter as RibbonTextBox;
            // Non-text-box parameters are ignored without error.
            if (ribbonTextBox != null)
                TextBox.getAPIWrapperOfRibbonTextBox(ribbonTextBox).raiseEnterPressedEvent();

            GC.KeepAlive(this);
        }

        public virtual event EventHandler CanExecuteChanged;

        protected virtual void raise_CanExecuteChanged(
          object value0,
          EventArgs value1)
        {
            // Copying to a local keeps a handler that unsubscribes after the null check from
            // causing a null call.
            EventHandler eventHandler = this.CanExecuteChanged;
            if (eventHandler == null)
                return;
            eventHandler(value0, value1);
        }
    }
}
