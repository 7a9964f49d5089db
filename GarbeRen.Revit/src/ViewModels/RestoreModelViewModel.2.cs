/*
 * Holds a Revit application and document and exposes a command that, when invoked, looks up a
 * custom Revit command by its id string and posts it to Revit for execution.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.PostHog;
using System.Collections.Generic;

namespace GarbeRen.Revit.ViewModels
{
    public partial class RestoreModelViewModel
    {
        private UIApplication uiapp;
        private Document doc;

        public List<Group> ModelGroups;
        public List<Group> DetailModelGroups;

        public RestoreModelViewModel(UIApplication ui, Document _doc)
        {
            uiapp = ui;
            doc = _doc;
        }

        #region Commands

        public System.Windows.Input.ICommand RestoreModelCommand
        {
            get
            {
                // Created on first access and cached, so every binding gets the same command
                // instance.
                if (_restoreModelCommand == null)
                    _restoreModelCommand = new Helpers.RelayCommand(RestoreModel);
                return _restoreModelCommand;
            }
        }

        /// <summary>
        /// The command parameter is ignored.
        /// </summary>
        private void RestoreModel(object commandParameter)
        {
            Autodesk.Revit.UI.RevitCommandId RestoreModelCommand = RevitCommandId.LookupCommandId("CustomCtrl_%CustomCtrl_%CustomCtrl_%GarbeRen%Solve%Preview%Restore Model");
            // Revit queues the posted command and runs it after control returns to Revit, not
            // during this call.
            uiapp.PostCommand(RestoreModelCommand);
        }

        #endregion
    }
}
