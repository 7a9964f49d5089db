/*
 * Wraps a Revit UI application and document for a view, and exposes a command that triggers
 * restore by posting another Revit command rather than editing the document directly.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using System.Collections.Generic;
using System.Windows.Input;

namespace GarbeRen.Revit.ViewModels
{
    public partial class RestoreModelViewModel
    {
        private UIApplication uiapp;
        private Autodesk.Revit.DB.Document doc;
        public List<Group> ModelGroups;
        public List<Group> DetailModelGroups;

        public RestoreModelViewModel(UIApplication ui, Autodesk.Revit.DB.Document _doc)
        {
            this.uiapp = ui;
            this.doc = _doc;
        }

        public ICommand RestoreModelCommand
        {
            get
            {
                // The command is created on first access and the same instance is returned
                // afterwards.
                if (_restoreModelCommand == null)
                    _restoreModelCommand = new RelayCommand(RestoreModel);

                return _restoreModelCommand;
            }
        }

        private void RestoreModel(object commandParameter)
        {
            // The identifier must match a registered command's id exactly for the lookup to
            // resolve.
            string addinID = "CustomCtrl_%CustomCtrl_%CustomCtrl_%GarbeRen%Solve%Preview%Restore Model";
            RevitCommandId macroCommand = RevitCommandId.LookupCommandId(addinID);
            // PostCommand only queues the command, which runs after this call returns control to
            // Revit.
            uiapp.PostCommand(macroCommand);
        }
    }
}
