/*
 * Lists the document's global parameters and opens an editor for the selected one, either on
 * double-click or through a command. The editor receives the stored option for that parameter and
 * the window's lspecFile, and gets one new condition if the option has none. When the editor
 * returns true, the option is saved to the document and the list is reloaded from it.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Logging;

namespace GarbeRen.Revit.Views
{
    public partial class GlobalParameterOptions : Window
    {
        /// <summary>
        /// Set by the caller after construction and handed to each editor; the constructor does not
        /// set it.
        /// </summary>
        public string lspecFile;
        public Document doc;

        public static readonly DependencyProperty GlobalParametersProperty = DependencyProperty.Register("GlobalParameters", typeof(ObservableCollection<GlobalParameter>), typeof(GlobalParameterOptions));
        public ObservableCollection<GlobalParameter> GlobalParameters
        {
            get
            {
                return (ObservableCollection<GlobalParameter>)GetValue(GlobalParametersProperty);
            }
            set
            {
                SetValue(GlobalParametersProperty, value);
            }
        }

        private void dgGlobalParameters_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"GlobalParameterOptions.dgGlobalParameters_MouseDoubleClick");
            // Opens the editor only when a row is selected.
            if (dgGlobalParameters.SelectedItem != null) EditGlobalParameterOption();
        }

        private void EditGlobalParameterOption()
        {
            Logger.LogDebug($"GlobalParameterOptions.EditGlobalParameterOption");
            var gp = (GlobalParameter)dgGlobalParameters.SelectedItem;
            // lspecFile is assigned after construction but before ShowDialog, so the editor and
            // its condition controls can read it while open.
            var editGPO = new EditGlobalParameterOpt(OptionTools.GetGlobalParameterOption(doc, gp));
            editGPO.lspecFile = lspecFile;
            // An option with no conditions gets one new condition tied to it, so the editor always
            // has at least one to show.
            if (editGPO.EditOpt.Conditions.Count < 1) editGPO.EditOpt.Conditions.Add(new GlobalParameterOptCond(editGPO.EditOpt));

            var result = editGPO.ShowDialog();
            if (result == true)
            {
                OptionTools.SaveGlobalParameterOption(doc, editGPO.EditOpt);
                // The whole collection is rebuilt from the document rather than updated in place,
                // so the grid reflects what was saved.
                GlobalParameters = new ObservableCollection<GlobalParameter>(ProjectTools.GetGlobalParameters(doc));
            }
        }

        public ICommand EditGlobalParameterOptionCommand
        {
            get
            {
                return new RelayCommand(a => EditGlobalParameterOptionCommand_Execute(a), obj => EditGlobalParameterOptionCommand_CanExecute(obj));
            }
        }

        /// <summary>
        /// Disables the command while no row is selected, which matches the double-click guard.
        /// </summary>
        private bool EditGlobalParameterOptionCommand_CanExecute(object obj)
        {
            if (dgGlobalParameters.SelectedItem == null)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        private void EditGlobalParameterOptionCommand_Execute(object obj)
        {
            Logger.LogDebug($"GlobalParameterOptions.EditGlobalParameterOptionCommand_Execute");
            EditGlobalParameterOption();
        }

        public GlobalParameterOptions(Document _doc)
        {
            // This call is required by the designer.
            InitializeComponent();

            // Add any initialization after the InitializeComponent() call.
            doc = _doc;
            // Filled from the document before DataContext is set, so the grid has rows when the
            // window first binds.
            GlobalParameters = new ObservableCollection<GlobalParameter>(ProjectTools.GetGlobalParameters(doc));
            DataContext = this;
        }
    }
}
