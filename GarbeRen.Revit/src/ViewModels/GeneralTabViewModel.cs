/*
 * Holds the settings of a general job tab as WPF dependency properties: job and output names and
 * folders, an assembly template file, project details, and a set of export and processing flags.
 * Writes to five of them (assembly template, job location, job name, output name and output
 * location) run static change callbacks. Each callback validates the new value and records or
 * clears a message in a shared error dictionary, which is published through INotifyDataErrorInfo.
 * Commands open Windows Forms file and folder dialogs and assign the chosen path, so a pick goes
 * through the same callback validation. A valid template change also opens that template in Revit
 * to set a metric-units flag on a shared settings singleton, which needs the UIApplication given
 * to the constructor.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Logging;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Deriving from DependencyObject lets these settings be dependency properties with change
    /// callbacks. It also ties each instance to the thread that created it, so reads and writes
    /// must happen on that UI thread. PropertyChanged is implemented separately, and within this
    /// class only the template callback raises it.
    /// </summary>
    public class GeneralTabViewModel : DependencyObject, INotifyPropertyChanged, INotifyDataErrorInfo
    {
        /// <summary>
        /// The interpolation markers have no placeholders, so these are plain constants. AddError
        /// compares the exact text to detect repeats, and GetErrors hands the text to the view for
        /// display.
        /// </summary>
        private const string msgJobNameEmpty = $"Job Name cannot be empty.";
        private const string msgOutputNameEmpty = $"Output Name cannot be empty.";
        private const string msgJobLocationEmpty = $"Job Location path cannot be empty.";
        private const string msgJobLocationNotExist = $"Job Location does not exist.";
        private const string msgOutputLocationEmpty = $"Output Location path cannot be empty.";
        private const string msgOutputLocationNotExist = $"Output Location does not exist.";
        private const string msgAssemblyTemplateEmpty = $"Assembly Template path cannot be empty.";
        private const string msgAssemblyTemplateNotExist = $"Assembly Template does not exist.";

        /// <summary>
        /// Maps a property name to its current messages. A name is present only while that property
        /// is invalid, and AddError keeps at most one message in its list.
        /// </summary>
        private Dictionary<string, List<string>> _errors;
        /// <summary>
        /// Set only by the constructor that takes a UIApplication. The template callback passes it
        /// on to open the template document.
        /// </summary>
        private readonly UIApplication app;
        /// <summary>
        /// Defaults to an empty string. WPF runs no change callback for a default value, so the
        /// initial empty template is flagged only by the constructor's explicit validation.
        /// </summary>
        public static readonly DependencyProperty AssemblyTemplateProperty = DependencyProperty.Register("AssemblyTemplate", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty, new PropertyChangedCallback(OnAssemblyTemplateChanged)));
        /// <summary>
        /// This is the only flag here that defaults to true.
        /// </summary>
        public static readonly DependencyProperty IsAutoAssembleProperty = DependencyProperty.Register("IsAutoAssemble", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(true));

        public static readonly DependencyProperty JobLocationProperty = DependencyProperty.Register("JobLocation", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty, new PropertyChangedCallback(OnJobLocationChanged)));

        /// <summary>
        /// The default is the literal placeholder "*Job Name*", the same text
        /// OutputNameCustomCommand writes back when custom naming is off.
        /// </summary>
        public static readonly DependencyProperty OutputNameProperty = DependencyProperty.Register("OutputName", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata("*Job Name*", new PropertyChangedCallback(OnOutputNameChanged)));

        /// <summary>
        /// Has no callback; this flag only steers what OutputNameCustomCommand writes.
        /// </summary>
        public static readonly DependencyProperty IsOutPutNameCustomProperty = DependencyProperty.Register("IsOutPutNameCustom", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        /// <summary>
        /// Registered without a callback, so any text, empty included, is stored with no
        /// validation. The same holds for the flags and project details below.
        /// </summary>
        public static readonly DependencyProperty EmailRecipientProperty = DependencyProperty.Register("EmailRecipient", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty JobNameProperty = DependencyProperty.Register("JobName", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty, new PropertyChangedCallback(OnJobNameChanged)));

        /// <summary>
        /// The default "*Job Folder*" passes OnOutputLocationChanged only by an exact,
        /// case-sensitive match with the literal used there and in OutputLocationCustomCommand.
        /// </summary>
        public static readonly DependencyProperty OutputLocationProperty = DependencyProperty.Register("OutputLocation", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata("*Job Folder*", new PropertyChangedCallback(OnOutputLocationChanged)));

        public static readonly DependencyProperty IsOutPutLocationCustomProperty = DependencyProperty.Register("IsOutPutLocationCustom", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty IsDWFProperty = DependencyProperty.Register("IsDWF", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty IsDWFxProperty = DependencyProperty.Register("IsDWFx", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty IsPDFProperty = DependencyProperty.Register("IsPDF", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty IsSolveOnLspRemoteProperty = DependencyProperty.Register("IsSolveOnLspRemote", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty IsJobPriorityHighProperty = DependencyProperty.Register("IsJobPriorityHigh", typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty ClientNameProperty = DependencyProperty.Register("ClientName", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty ProjectAddressProperty = DependencyProperty.Register("ProjectAddress", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty SubdivisionProperty = DependencyProperty.Register("Subdivision", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty LotNumberProperty = DependencyProperty.Register("LotNumber", typeof(string), typeof(GeneralTabViewModel), new PropertyMetadata(string.Empty));

        /// <summary>
        /// A null callback in the metadata is the same as registering none, so these flags are
        /// stored without side effects.
        /// </summary>
        public static readonly DependencyProperty IsFBXProperty =
            DependencyProperty.Register(nameof(IsFBX), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        public static readonly DependencyProperty IsIFCProperty =
            DependencyProperty.Register(nameof(IsIFC), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        public static readonly DependencyProperty IsConnectProperty =
            DependencyProperty.Register(nameof(IsConnect), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        public static readonly DependencyProperty IsMirrorProjectProperty =
            DependencyProperty.Register(nameof(IsMirrorProject), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        public static readonly DependencyProperty IsSolveRoutinesProperty =
            DependencyProperty.Register(nameof(IsSolveRoutines), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        public static readonly DependencyProperty IsUploadToCloudProperty =
            DependencyProperty.Register(nameof(IsUploadToCloud), typeof(bool), typeof(GeneralTabViewModel), new PropertyMetadata(
                false, null));

        /// <summary>
        /// The CLR wrappers only forward to GetValue and SetValue. WPF bindings set the dependency
        /// property directly and skip the wrapper, so any on-change logic belongs in the registered
        /// callbacks, not here.
        /// </summary>
        public string AssemblyTemplate
        {
            get
            {
                return Conversions.ToString(GetValue(AssemblyTemplateProperty));
            }

            set
            {
                // The callback runs only when the new value differs from the current one, so
                // assigning the same path again does not reopen the template.
                SetValue(AssemblyTemplateProperty, value);
            }
        }

        public bool IsAutoAssemble
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsAutoAssembleProperty));
            }

            set
            {
                SetValue(IsAutoAssembleProperty, value);
            }
        }

        public string JobLocation
        {
            get
            {
                return Conversions.ToString(GetValue(JobLocationProperty));
            }

            set
            {
                SetValue(JobLocationProperty, value);
            }
        }

        public string OutputName
        {
            get
            {
                return Conversions.ToString(GetValue(OutputNameProperty));
            }

            set
            {
                SetValue(OutputNameProperty, value);
            }
        }

        public bool IsOutPutNameCustom
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsOutPutNameCustomProperty));
            }

            set
            {
                SetValue(IsOutPutNameCustomProperty, value);
            }
        }

        public string EmailRecipient
        {
            get
            {
                return Conversions.ToString(GetValue(EmailRecipientProperty));
            }

            set
            {
                SetValue(EmailRecipientProperty, value);
            }
        }

        public string JobName
        {
            get
            {
                return Conversions.ToString(GetValue(JobNameProperty));
            }

            set
            {
                SetValue(JobNameProperty, value);
            }
        }

        public string OutputLocation
        {
            get
            {
                return Conversions.ToString(GetValue(OutputLocationProperty));
            }

            set
            {
                SetValue(OutputLocationProperty, value);
            }
        }

        public bool IsOutPutLocationCustom
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsOutPutLocationCustomProperty));
            }

            set
            {
                SetValue(IsOutPutLocationCustomProperty, value);
            }
        }

        public bool IsDWF
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsDWFProperty));
            }

            set
            {
                SetValue(IsDWFProperty, value);
            }
        }

        public bool IsDWFx
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsDWFxProperty));
            }

            set
            {
                SetValue(IsDWFxProperty, value);
            }
        }

        public bool IsPDF
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsPDFProperty));
            }

            set
            {
                SetValue(IsPDFProperty, value);
            }
        }

        public bool IsSolveOnLspRemote
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsSolveOnLspRemoteProperty));
            }

            set
            {
                SetValue(IsSolveOnLspRemoteProperty, value);
            }
        }

        public bool IsJobPriorityHigh
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsJobPriorityHighProperty));
            }

            set
            {
                SetValue(IsJobPriorityHighProperty, value);
            }
        }

        public string ClientName
        {
            get
            {
                return Conversions.ToString(GetValue(ClientNameProperty));
            }

            set
            {
                SetValue(ClientNameProperty, value);
            }
        }

        public string ProjectAddress
        {
            get
            {
                return Conversions.ToString(GetValue(ProjectAddressProperty));
            }

            set
            {
                SetValue(ProjectAddressProperty, value);
            }
        }

        public string Subdivision
        {
            get
            {
                return Conversions.ToString(GetValue(SubdivisionProperty));
            }

            set
            {
                SetValue(SubdivisionProperty, value);
            }
        }

        public string LotNumber
        {
            get
            {
                return Conversions.ToString(GetValue(LotNumberProperty));
            }

            set
            {
                SetValue(LotNumberProperty, value);
            }
        }

        public bool IsFBX
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsFBXProperty));
            }
            set
            {
                SetValue(IsFBXProperty, value);
            }
        }

        public bool IsIFC
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsIFCProperty));
            }
            set
            {
                SetValue(IsIFCProperty, value);
            }
        }

        public bool IsConnect
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsConnectProperty));
            }
            set
            {
                SetValue(IsConnectProperty, value);
            }
        }

        public bool IsMirrorProject
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsMirrorProjectProperty));
            }
            set
            {
                SetValue(IsMirrorProjectProperty, value);
            }
        }

        public bool IsSolveRoutines
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsSolveRoutinesProperty));
            }
            set
            {
                SetValue(IsSolveRoutinesProperty, value);
            }
        }

        public bool IsUploadToCloud
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsUploadToCloudProperty));
            }
            set
            {
                SetValue(IsUploadToCloudProperty, value);
            }
        }

        /// <summary>
        /// A new RelayCommand is built on each read of this property. The command parameter is
        /// ignored, and CanExecute always allows the command.
        /// </summary>
        public ICommand SelectJobLocationCommand
        {
            get
            {
                return new RelayCommand((a0) => SelectJobLocationsCommand_Execute(), SelectJobLocationsCommand_CanExecute);
            }
        }

        private bool SelectJobLocationsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectJobLocationsCommand_Execute()
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(SelectJobLocationsCommand_Execute)}");
            // The dialog opens at the current job folder. The chosen path is written back only on
            // OK, so cancelling leaves the value and its errors untouched.
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog
            {
                SelectedPath = JobLocation
            };
            // The assignment runs OnJobLocationChanged, which checks again that the folder exists.
            if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                JobLocation = folderBrowserDialog.SelectedPath;
        }

        public ICommand SelectAssemblyTemplateCommand
        {
            get
            {
                return new RelayCommand((a0) => SelectAssemblyTemplateCommand_Execute(), SelectAssemblyTemplateCommand_CanExecute);
            }
        }

        private bool SelectAssemblyTemplateCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectAssemblyTemplateCommand_Execute()
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(SelectAssemblyTemplateCommand_Execute)}");
            // The filter only narrows what the dialog lists. The change callback still checks
            // existence and the ".rvt" extension on whatever value arrives.
            var openFileDialog = new System.Windows.Forms.OpenFileDialog
            {
                Title = "Select Assembly Template .rvt File",
                Filter = "Revit Project Files (*.rvt)|*.rvt"
            };
            // On OK, the assignment runs OnAssemblyTemplateChanged. For a valid template, that
            // callback opens the document in Revit before returning, so this call lasts as long as
            // that open.
            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                AssemblyTemplate = openFileDialog.FileName;
        }

        public ICommand SelectOutputLocationCommand
        {
            get
            {
                return new RelayCommand((a0) => SelectOutputLocationsCommand_Execute(), SelectOutputLocationsCommand_CanExecute);
            }
        }

        private bool SelectOutputLocationsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectOutputLocationsCommand_Execute()
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(SelectOutputLocationsCommand_Execute)}");
            // As with the job folder, only OK writes the pick back, and the assignment then runs
            // OnOutputLocationChanged.
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog
            {
                SelectedPath = OutputLocation
            };
            if (folderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                OutputLocation = folderBrowserDialog.SelectedPath;
        }

        public ICommand OutputNameCustomCommand
        {
            get
            {
                return new RelayCommand(OutputNameCustomCommand_Execute, OutputNameCustomCommand_CanExecute);
            }
        }

        private bool OutputNameCustomCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OutputNameCustomCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OutputNameCustomCommand_Execute)}");

            // The flag is read as it stands when the command runs. Example: with custom naming on
            // and JobName "Tower A", OutputName becomes "Tower A". With custom naming on and an
            // empty JobName, OutputName becomes empty and OnOutputNameChanged records
            // msgOutputNameEmpty. With custom naming off, the placeholder is restored, which
            // clears that error. The copy is a one-time snapshot, so later JobName edits do not
            // carry over.
            if (IsOutPutNameCustom)
                OutputName = JobName;
            else
                OutputName = "*Job Name*";
        }

        public ICommand OutputLocationCustomCommand
        {
            get
            {
                return new RelayCommand(OutputLocationCustomCommand_Execute, OutputLocationCustomCommand_CanExecute);
            }
        }

        private bool OutputLocationCustomCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OutputLocationCustomCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OutputLocationCustomCommand_Execute)}");

            // Follows the same pattern for the folder. With custom on, JobLocation is copied, so
            // an empty or missing job folder produces the matching output-location error. With
            // custom off, "*Job Folder*" is written, which OnOutputLocationChanged accepts,
            // clearing any output-location error.
            if (IsOutPutLocationCustom)
                OutputLocation = JobLocation;
            else
                OutputLocation = "*Job Folder*";
        }

        /// <summary>
        /// Creates the error map but validates nothing and leaves app null, so every property
        /// starts with no error. A later change to a valid template reaches
        /// UpdateMetricUnitInformation without an application. The resulting exception is caught
        /// and logged there, and the units flag keeps its value.
        /// </summary>
        public GeneralTabViewModel()
        {
            _errors = new Dictionary<string, List<string>>();
        }

        /// <summary>
        /// The error map must exist before the validators run, since they write to it. The
        /// validators are called directly because default values fire no callbacks. With empty
        /// defaults, the job folder, template and job name all start with an error, so HasErrors is
        /// true until they are filled in. OutputName and OutputLocation are not checked here; their
        /// placeholder defaults would pass anyway.
        /// </summary>
        public GeneralTabViewModel(UIApplication application)
        {
            _errors = new Dictionary<string, List<string>>();
            app = application;
            ValidateJobLocation(JobLocation);
            ValidateAssemblyTemplate(AssemblyTemplate);
            ValidateJobName(JobName);
        }

        /// <summary>
        /// Applies the same three cases as OnJobLocationChanged. Null or empty gives the empty
        /// message, an existing directory clears the error, and anything else gives the not-exist
        /// message.
        /// </summary>
        private void ValidateJobLocation(string currentJobLocation)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(ValidateJobLocation)}");

            if (string.IsNullOrEmpty(currentJobLocation))
            {
                AddError(nameof(JobLocation), msgJobLocationEmpty);
                return;
            }
            else if (Directory.Exists(currentJobLocation))
            {
                ClearErrors(nameof(JobLocation));
            }
            else
            {
                AddError(nameof(JobLocation), msgJobLocationNotExist);
            }

        }

        /// <summary>
        /// The extension test ignores case (third argument true), so "Plan.RVT" is accepted like
        /// "Plan.rvt" when the file is present.
        /// </summary>
        private void ValidateAssemblyTemplate(string currentAssemblyTemplate)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(ValidateAssemblyTemplate)}");

            // The file must exist and its extension must be .rvt. For example, an existing
            // "Base.rfa" still gets msgAssemblyTemplateNotExist. Unlike the change callback, this
            // check never opens the template, so the units flag is not set from the constructor.
            if (string.IsNullOrEmpty(currentAssemblyTemplate))
            {
                AddError(nameof(AssemblyTemplate), msgAssemblyTemplateEmpty);
                return;
            }
            else if (File.Exists(currentAssemblyTemplate) && Operators.CompareString(Path.GetExtension(currentAssemblyTemplate), ".rvt", true) == 0)
            {
                ClearErrors(nameof(AssemblyTemplate));

            }
            else
            {
                AddError(nameof(AssemblyTemplate), msgAssemblyTemplateNotExist);
            }
        }

        /// <summary>
        /// Only emptiness is checked, so whitespace such as " " counts as a valid job name.
        /// </summary>
        private void ValidateJobName(string currentJobName)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(ValidateJobName)}");

            if (string.IsNullOrEmpty(currentJobName))
            {
                AddError(nameof(JobName), msgJobNameEmpty);
                return;
            }
            else
            {
                ClearErrors(nameof(JobName));
            }

        }

        /// <summary>
        /// Registered in static metadata, so it is static and receives the changed instance as d;
        /// the cast assumes the property is only set on this type. It repeats
        /// ValidateAssemblyTemplate's rules and, on success, also reads the template's units.
        /// </summary>
        private static void OnAssemblyTemplateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OnAssemblyTemplateChanged)}");

            string newAssemblyTemplate = Conversions.ToString(e.NewValue);
            var generalTabViewModel = (GeneralTabViewModel)d;

            // The empty branch returns before the PropertyChanged call at the end, so only
            // non-empty values raise that event.
            if (string.IsNullOrEmpty(newAssemblyTemplate))
            {
                generalTabViewModel.AddError(nameof(AssemblyTemplate), msgAssemblyTemplateEmpty);
                return;
            }
            else if (File.Exists(newAssemblyTemplate) && Operators.CompareString(Path.GetExtension(newAssemblyTemplate), ".rvt", true) == 0)
            {
                generalTabViewModel.ClearErrors(nameof(AssemblyTemplate));
                // Runs after the error is cleared and only for a path that passed both checks. A
                // failure inside it is logged but does not turn the template invalid.
                UpdateMetricUnitInformation(newAssemblyTemplate, generalTabViewModel.app);

            }
            else
            {
                generalTabViewModel.AddError(nameof(AssemblyTemplate), msgAssemblyTemplateNotExist);
            }
            generalTabViewModel.RaisePropertyChanged(nameof(AssemblyTemplate));
        }

        /// <summary>
        /// Opens the file as a Revit document only to read its display unit system. METRIC sets the
        /// shared flag to true, and any other unit system sets it to false.
        /// </summary>
        private static void UpdateMetricUnitInformation(string newAssemblyTemplate, UIApplication app)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(UpdateMetricUnitInformation)}");

            try
            {
                // OpenDocumentFile loads the whole model, which makes this the slow step of a
                // template change.
                Document document = app.Application.OpenDocumentFile(newAssemblyTemplate);
                if (document != null)
                {
                    if (document.DisplayUnitSystem == DisplayUnit.METRIC)
                        MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = true;
                    else
                    {
                        MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = false;
                    }
                    // Close(false) closes without saving, so the template file on disk is not
                    // modified.
                    document.Close(false);
                }
            }
            catch (Exception ex)
            {
                // The VB runtime error bookkeeping around the log call does not change the
                // outcome. The exception is logged as a warning and swallowed, so the shared flag
                // keeps its prior value.
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Validates against the disk only at the moment of change. Example: "D:\Jobs\New" entered
        /// before that folder exists gets msgJobLocationNotExist. Creating the folder afterwards
        /// leaves the error in place until a different value is set. This callback raises no
        /// PropertyChanged; bindings learn of error changes through ErrorsChanged.
        /// </summary>
        private static void OnJobLocationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OnJobLocationChanged)}");

            string newJobLocation = Conversions.ToString(e.NewValue);
            var generalTabViewModel = (GeneralTabViewModel)d;

            if (string.IsNullOrEmpty(newJobLocation))
            {
                generalTabViewModel.AddError(nameof(JobLocation), msgJobLocationEmpty);
                return;
            }
            else if (Directory.Exists(newJobLocation))
            {
                generalTabViewModel.ClearErrors(nameof(JobLocation));
            }
            else
            {
                generalTabViewModel.AddError(nameof(JobLocation), msgJobLocationNotExist);
            }
        }

        /// <summary>
        /// Applies the same emptiness-only rule as ValidateJobName.
        /// </summary>
        private static void OnJobNameChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OnJobNameChanged)}");

            string newJobName = Conversions.ToString(e.NewValue);

            var generalTabViewModel = (GeneralTabViewModel)d;
            if (string.IsNullOrEmpty(newJobName))
            {
                generalTabViewModel.AddError(nameof(JobName), msgJobNameEmpty);
            }
            else
            {
                generalTabViewModel.ClearErrors(nameof(JobName));
            }
        }

        /// <summary>
        /// Accepts an existing directory or the exact placeholder "*Job Folder*". The placeholder
        /// test is case-sensitive (third argument false), so "*job folder*" is rejected unless a
        /// directory of that name exists. Directory.Exists returns false instead of throwing for
        /// malformed paths, so those fall through to the not-exist message.
        /// </summary>
        private static void OnOutputLocationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OnOutputLocationChanged)}");

            string newOutputLocation = Conversions.ToString(e.NewValue);

            var generalTabViewModel = (GeneralTabViewModel)d;
            if (string.IsNullOrEmpty(newOutputLocation))
            {
                generalTabViewModel.AddError(nameof(OutputLocation), msgOutputLocationEmpty);
                return;
            }
            else if (Directory.Exists(newOutputLocation) || Operators.CompareString(newOutputLocation, "*Job Folder*", false) == 0)
            {
                generalTabViewModel.ClearErrors(nameof(OutputLocation));
            }
            else
            {
                generalTabViewModel.AddError(nameof(OutputLocation), msgOutputLocationNotExist);
            }
        }

        /// <summary>
        /// Only emptiness is checked, so the "*Job Name*" placeholder and any other text count as
        /// valid.
        /// </summary>
        private static void OnOutputNameChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GeneralTabViewModel)}.{nameof(OnOutputNameChanged)}");

            string newOutputName = Conversions.ToString(e.NewValue);

            var generalTabViewModel = (GeneralTabViewModel)d;
            if (string.IsNullOrEmpty(newOutputName))
            {
                generalTabViewModel.AddError(nameof(OutputName), msgOutputNameEmpty);
            }
            else
            {
                generalTabViewModel.ClearErrors(nameof(OutputName));
            }
        }

        /// <summary>
        /// Duplicate messages are ignored and raise no event. A new message replaces the earlier
        /// one, so a property never holds both the empty and not-exist messages.
        /// </summary>
        private void AddError(string propertyName, string errorMessage)
        {
            if (!_errors.ContainsKey(propertyName))
                _errors[propertyName] = new List<string>();
            if (!_errors[propertyName].Contains(errorMessage))
            {
                _errors[propertyName].Clear();
                _errors[propertyName].Add(errorMessage);
                // The event fires after the list is updated, so handlers that call GetErrors see
                // the new message. Example: an empty value followed by a missing path raises two
                // events, and the list ends with only the not-exist text.
                ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Removes the whole entry instead of emptying the list, which HasErrors depends on. A
        /// property with no entry is left alone and raises no event.
        /// </summary>
        private void ClearErrors(string propertyName)
        {
            if (_errors.ContainsKey(propertyName))
            {
                _errors.Remove(propertyName);
                ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
            }
        }

        public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Public so other code can raise notifications; inside this class only the template
        /// callback calls it.
        /// </summary>
        public void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// True while any entry exists. Entries are removed on clear and AddError never leaves an
        /// empty list, so an entry always means at least one message. No PropertyChanged is raised
        /// for HasErrors itself.
        /// </summary>
        public bool HasErrors
        {
            get
            {
                return _errors.Any();
            }
        }

        /// <summary>
        /// Returns the stored list itself rather than a copy, and a new empty list for a property
        /// without an entry.
        /// </summary>
        public IEnumerable GetErrors(string propertyName)
        {
            if (_errors.ContainsKey(propertyName))
                return _errors[propertyName];

            return new List<string>();
        }
    }
}
