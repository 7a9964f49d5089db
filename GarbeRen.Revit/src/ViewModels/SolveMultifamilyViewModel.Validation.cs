/*
 * Holds the settings of one unit tab in the multifamily solve form as WPF dependency properties,
 * and reports field errors to bound controls through INotifyDataErrorInfo. Property-changed
 * callbacks check the offsets, paths and names as they change, and write at most one message per
 * property into _errors through AddError and ClearErrors, which raise ErrorsChanged. JobLocation,
 * JobName, OutputLocation and OutputName are checked only when IsUseGeneralSettingsForJobSection
 * and IsUsePreviouslySolvedProject are both false; otherwise their errors are cleared. Flipping
 * either general-settings flag rechecks JobLocation and JobName and opens or closes the matching
 * expander. The commands open file and folder dialogs and write the chosen path back into a
 * property, so that property's callback validates it; choosing a project file also derives the
 * garberen.xml path and reloads or clears the options control.
 */
#nullable disable

using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using System.Windows;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// Derives from DependencyObject so its settings can be dependency properties with change
    /// callbacks. It also implements INotifyPropertyChanged itself, for the computed properties
    /// (the tooltips and IsExpanderEnabled) that have no dependency property of their own.
    /// </summary>
    public class UnitTabViewModel : DependencyObject, System.ComponentModel.INotifyDataErrorInfo, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Maps a property name to its current error messages. AddError keeps each list at one
        /// entry, and ClearErrors removes the key instead of leaving an empty list, so HasErrors
        /// can simply test whether any key is present.
        /// </summary>
        private Dictionary<string, List<string>> _errors = new Dictionary<string, List<string>>();

        // Unit messages
        const string UnitImperialMsgError = "Input must be in format 0'0\" (e.g., 5'10\", -2'6\", -0'6\"). ";
        /// <summary>
        /// Shared by both offset fields whenever metric mode is on and the text is not a plain
        /// optionally signed whole number, for example "12.5" or "12mm".
        /// </summary>
        const string UnitMetricMsgError = "Input must be a valid integer millimeter. Decimal numbers are not allowed.";

        //Job messages
        const string msgJobLocationEmpty = "Job Location path cannot be empty.";
        const string msgJobLocationNotExist = "Job Location does not exist.";
        const string msgOutputLocationEmpty = "Output Location path cannot be empty.";
        const string msgOutputLocationNotExist = "Output Location does not exist.";
        const string msgProjectFileEmpty = "Project file path cannot be empty.";
        const string msgProjectFileNotExist = "Project file does not exist.";
        const string msgJobNameEmpty = "Job Name cannot be empty.";
        const string msgOutputNameEmpty = "Output Name cannot be empty.";

        //Tooltips
        private const string Tooltip_Metric = "Enter values in integer millimeters without the millimeters symbol.";
        /// <summary>
        /// Returned by both tooltip getters when MultifamilySolveSettings reports imperial mode.
        /// </summary>
        private const string Tooltip_Imperial = "Enter a value in feet and inches format. Example: 5'10\", -2'6\", or -0'6\".";

        /// <summary>
        /// unitNumber is used only to build the tab heading; for example, 3 gives "Unit 3
        /// Settings". The offsets need no check here because their empty defaults pass both format
        /// checks, and OutputLocation and OutputName stay free of errors until their values change.
        /// </summary>
        public UnitTabViewModel(int unitNumber)
        {
            UnitTitle = $"Unit {unitNumber} Settings";

            // Dependency property callbacks do not run for registered defaults, so the initial
            // state is validated here by hand. ProjectFile starts empty, so it always carries
            // msgProjectFileEmpty until a file is chosen. JobLocation and JobName start cleared,
            // because ValidateJobLocation and ValidateJobName check
            // IsUseGeneralSettingsForJobSection, which defaults to true.
            ValidateJobLocation(JobLocation);
            ValidateProjectFile(ProjectFile);
            ValidateJobName(JobName);
        }

        /// <summary>
        /// Both tooltips are worked out again from the shared settings singleton on every read.
        /// Nothing in this class watches that setting, so RefreshTooltips must be called after the
        /// unit system changes, or bound controls keep showing the old text.
        /// </summary>
        public string VerticalUnitOffsetTooltip => MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve ? Tooltip_Metric : Tooltip_Imperial;
        public string FrontBackUnitOffsetTooltip => MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve ? Tooltip_Metric : Tooltip_Imperial;
        /// <summary>
        /// Raises PropertyChanged for both tooltip names so that bindings read the getters again
        /// and pick up the current unit system.
        /// </summary>
        public void RefreshTooltips()
        {
            RaisePropertyChanged(nameof(VerticalUnitOffsetTooltip));
            RaisePropertyChanged(nameof(FrontBackUnitOffsetTooltip));
        }

        // :: Unit Tab -- Source File Path

        public static readonly DependencyProperty UnitTitleProperty = DependencyProperty.Register(
            "UnitTitle", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string UnitTitle
        {
            get { return (string)GetValue(UnitTitleProperty); }
            set { SetValue(UnitTitleProperty, value); }
        }

        /// <summary>
        /// Has no change callback and so is never validated. It is set by SelectSourceFileCommand
        /// and SelectProjectFileCommand, and UpdateSelOptsControl reads it.
        /// </summary>
        public static readonly DependencyProperty SourceFileProperty = DependencyProperty.Register(
            "SourceFile", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string SourceFile
        {
            get { return (string)GetValue(SourceFileProperty); }
            set { SetValue(SourceFileProperty, value); }
        }

        // :: Unit Tab -- Checkbox: Use Previously Solved #

        public static DependencyProperty ReadOnlyIsUsePreviouslySolvedProjectProperty = DependencyProperty.Register(
            "IsUsePreviouslySolvedProject", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false, OnIsUsePreviouslySolvedProjectChanged));

        /// <summary>
        /// Its callback refreshes IsExpanderEnabled and sets both expanders. The job and output
        /// validators also read this flag, but changing it does not recheck them, so an existing
        /// error stays until its field changes again.
        /// </summary>
        public bool IsUsePreviouslySolvedProject
        {
            get { return (bool)GetValue(ReadOnlyIsUsePreviouslySolvedProjectProperty); }
            set { SetValue(ReadOnlyIsUsePreviouslySolvedProjectProperty, value); }
        }

        // :: Unit Tab -- Vertical Unit Offset

        public static readonly DependencyProperty VerticalUnitOffsetProperty = DependencyProperty.Register(
            "VerticalUnitOffset", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty, OnVerticalUnitOffsetChanged));

        public string VerticalUnitOffset
        {
            get { return (string)GetValue(VerticalUnitOffsetProperty); }
            set { SetValue(VerticalUnitOffsetProperty, value); }
        }

        // :: Unit Tab -- Project File Path

        public static readonly DependencyProperty ProjectFileProperty = DependencyProperty.Register(
            "ProjectFile", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty, OnProjectFileChanged));

        /// <summary>
        /// OnProjectFileChanged and ValidateProjectFile apply the same three-way check: empty, an
        /// existing .rvt file, or anything else.
        /// </summary>
        public string ProjectFile
        {
            get { return (string)GetValue(ProjectFileProperty); }
            set { SetValue(ProjectFileProperty, value); }
        }

        // :: Unit Tab -- Front Back Unit OffsetPath

        public static readonly DependencyProperty FrontBackUnitOffsetProperty = DependencyProperty.Register(
            "FrontBackUnitOffset", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty, OnFrontBackUnitOffsetChanged));

        public string FrontBackUnitOffset
        {
            get { return (string)GetValue(FrontBackUnitOffsetProperty); }
            set { SetValue(FrontBackUnitOffsetProperty, value); }
        }

        // :: Unit Tab -- CheckBox : Use General Settings For (Cloud)Publish

        public static DependencyProperty IsUseGeneralSettingsForPublishSectionProperty = DependencyProperty.Register(
            "IsUseGeneralSettingsForPublishSection", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(true, OnIsUseGeneralSettingsForPublishSectionChanged));

        /// <summary>
        /// Defaults to true. Because callbacks do not fire for registered defaults, the publish
        /// expander's first state comes from IsExpandedPublishSettings' own default and not from
        /// this flag.
        /// </summary>
        public bool IsUseGeneralSettingsForPublishSection
        {
            get { return (bool)GetValue(IsUseGeneralSettingsForPublishSectionProperty); }
            set { SetValue(IsUseGeneralSettingsForPublishSectionProperty, value); }
        }

        // :: Unit Tab -- Job Location

        public static readonly DependencyProperty JobLocationProperty = DependencyProperty.Register(
            "JobLocation", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty, OnJobLocationChanged));

        public string JobLocation
        {
            get { return (string)GetValue(JobLocationProperty); }
            set { SetValue(JobLocationProperty, value); }
        }

        // :: Unit Tab -- Output Location

        public static readonly DependencyProperty OutputNameProperty = DependencyProperty.Register(
            "OutputName", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata("*Job Name*", OnOutputNameChanged));

        public string OutputName
        {
            get { return (string)GetValue(OutputNameProperty); }
            set { SetValue(OutputNameProperty, value); }
        }

        /// <summary>
        /// This is a plain flag with no callback. It is read only when OutputNameCustomCommand
        /// runs, to decide between the placeholder and a copy of JobName.
        /// </summary>
        public static readonly DependencyProperty IsOutPutNameCustomProperty = DependencyProperty.Register(
            "IsOutPutNameCustom", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public static readonly DependencyProperty EmailRecipientProperty = DependencyProperty.Register(
            "EmailRecipient", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string EmailRecipient
        {
            get { return (string)GetValue(EmailRecipientProperty); }
            set { SetValue(EmailRecipientProperty, value); }
        }

        public bool IsOutPutNameCustom
        {
            get { return (bool)GetValue(IsOutPutNameCustomProperty); }
            set { SetValue(IsOutPutNameCustomProperty, value); }
        }

        public string JobName
        {
            get { return (string)GetValue(JobNameProperty); }
            set { SetValue(JobNameProperty, value); }
        }

        public static readonly DependencyProperty JobNameProperty = DependencyProperty.Register(
            "JobName", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty, OnJobNameChanged));

        public string OutputLocation
        {
            get { return (string)GetValue(OutputLocationProperty); }
            set { SetValue(OutputLocationProperty, value); }
        }

        /// <summary>
        /// Defaults to the placeholder "*Job Folder*". OnOutputLocationChanged accepts exactly this
        /// text as valid even though no folder by that name exists.
        /// </summary>
        public static readonly DependencyProperty OutputLocationProperty = DependencyProperty.Register(
            "OutputLocation", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata("*Job Folder*", OnOutputLocationChanged));

        public static readonly DependencyProperty IsOutPutLocationCustomProperty = DependencyProperty.Register(
            "IsOutPutLocationCustom", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        /// <summary>
        /// Read only by OutputLocationCustomCommand, which chooses between the "*Job Folder*"
        /// placeholder and a copy of JobLocation.
        /// </summary>
        public bool IsOutPutLocationCustom
        {
            get { return (bool)GetValue(IsOutPutLocationCustomProperty); }
            set { SetValue(IsOutPutLocationCustomProperty, value); }
        }

        // :: Unit Tab -- Output File Types -- DWF , DWFx, PDF

        public static readonly DependencyProperty IsDWFProperty = DependencyProperty.Register(
             "IsDWF", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsDWF
        {
            get { return (bool)GetValue(IsDWFProperty); }
            set { SetValue(IsDWFProperty, value); }
        }

        public static readonly DependencyProperty IsDWFxProperty = DependencyProperty.Register(
            "IsDWFx", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsDWFx
        {
            get { return (bool)GetValue(IsDWFxProperty); }
            set { SetValue(IsDWFxProperty, value); }
        }

        public static readonly DependencyProperty IsPDFProperty = DependencyProperty.Register(
            "IsPDF", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsPDF
        {
            get { return (bool)GetValue(IsPDFProperty); }
            set { SetValue(IsPDFProperty, value); }
        }

        // :: Unit Tab -- Checkbox: Solve Job on LSP Remote

        public static readonly DependencyProperty IsSolveOnLspRemoteProperty = DependencyProperty.Register(
            "IsSolveOnLspRemote", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsSolveOnLspRemote
        {
            get { return (bool)GetValue(IsSolveOnLspRemoteProperty); }
            set { SetValue(IsSolveOnLspRemoteProperty, value); }
        }

        // :: Unit Tab -- Checkbox: Set  Job Priority to High

        public static readonly DependencyProperty IsJobPriorityHighProperty = DependencyProperty.Register(
            "IsJobPriorityHigh", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsJobPriorityHigh
        {
            get { return (bool)GetValue(IsJobPriorityHighProperty); }
            set { SetValue(IsJobPriorityHighProperty, value); }
        }


        // :: Unit Tab -- CheckBox : Use General Settings For Job Section

        public static DependencyProperty IsUseGeneralSettingsForJobSectionProperty = DependencyProperty.Register(
            "IsUseGeneralSettingsForJobSection", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(true, IsUseGeneralSettingsForJobSectionChanged));

        /// <summary>
        /// Defaults to true, and the constructor relies on this so that JobLocation and JobName
        /// start without errors. Its callback IsUseGeneralSettingsForJobSectionChanged rechecks
        /// both fields and opens or closes the job expander.
        /// </summary>
        public bool IsUseGeneralSettingsForJobSection
        {
            get { return (bool)GetValue(IsUseGeneralSettingsForJobSectionProperty); }
            set { SetValue(IsUseGeneralSettingsForJobSectionProperty, value); }
        }

        // :: Unit Tab -- Client Name

        public static readonly DependencyProperty ClientNameProperty = DependencyProperty.Register(
            "ClientName", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string ClientName
        {
            get { return (string)GetValue(ClientNameProperty); }
            set { SetValue(ClientNameProperty, value); }
        }

        // :: Unit Tab -- Project Address

        public static readonly DependencyProperty ProjectAddressProperty = DependencyProperty.Register(
            "ProjectAddress", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string ProjectAddress
        {
            get { return (string)GetValue(ProjectAddressProperty); }
            set { SetValue(ProjectAddressProperty, value); }
        }

        // :: Unit Tab -- Subdivision

        public static readonly DependencyProperty SubdivisionProperty = DependencyProperty.Register(
            "Subdivision", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string Subdivision
        {
            get { return (string)GetValue(SubdivisionProperty); }
            set { SetValue(SubdivisionProperty, value); }
        }

        // :: Unit Tab -- Lot Number

        public static readonly DependencyProperty LotNumberProperty = DependencyProperty.Register(
            "LotNumber", typeof(string), typeof(UnitTabViewModel), new PropertyMetadata(string.Empty));

        public string LotNumber
        {
            get { return (string)GetValue(LotNumberProperty); }
            set { SetValue(LotNumberProperty, value); }
        }

        // :: 3D Model File Types -- FBX & IFC

        public static readonly DependencyProperty IsFBXProperty = DependencyProperty.Register(
             "IsFBX", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsFBX
        {
            get { return (bool)GetValue(IsFBXProperty); }
            set { SetValue(IsFBXProperty, value); }
        }

        public static readonly DependencyProperty IsIFCProperty = DependencyProperty.Register(
            "IsIFC", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsIFC
        {
            get { return (bool)GetValue(IsIFCProperty); }
            set { SetValue(IsIFCProperty, value); }
        }

        public static readonly DependencyProperty IsConnectProperty = DependencyProperty.Register(
            "IsConnect", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsConnect
        {
            get { return (bool)GetValue(IsConnectProperty); }
            set { SetValue(IsConnectProperty, value); }
        }

        // :: Unit Tab -- Checkbox: Mirror Project

        public static readonly DependencyProperty IsMirrorProjectProperty = DependencyProperty.Register(
            "IsMirrorProject", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsMirrorProject
        {
            get { return (bool)GetValue(IsMirrorProjectProperty); }
            set { SetValue(IsMirrorProjectProperty, value); }
        }

        // :: Unit Tab -- Checkbox: Solve Routines

        public static readonly DependencyProperty IsSolveRoutinesProperty = DependencyProperty.Register(
            "IsSolveRoutines", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsSolveRoutines
        {
            get { return (bool)GetValue(IsSolveRoutinesProperty); }
            set { SetValue(IsSolveRoutinesProperty, value); }
        }

        // :: Unit Tab -- Upload To ACC

        public static readonly DependencyProperty IsUploadToCloudProperty = DependencyProperty.Register(
            "IsUploadToCloud", typeof(bool), typeof(UnitTabViewModel), new PropertyMetadata(false));

        public bool IsUploadToCloud
        {
            get { return (bool)GetValue(IsUploadToCloudProperty); }
            set { SetValue(IsUploadToCloudProperty, value); }
        }

        // :: Unit Tab -- Expander - Job Details

        public static DependencyProperty IsExpandedJobDetailsProperty = DependencyProperty.Register(
            "IsExpandedJobDetails", typeof(bool), typeof(UnitTabViewModel));

        /// <summary>
        /// Registered without metadata, so it starts as false (the default for bool). Both
        /// expanders therefore begin collapsed until a flag callback sets them.
        /// </summary>
        public bool IsExpandedJobDetails
        {
            get { return (bool)GetValue(IsExpandedJobDetailsProperty); }
            set { SetValue(IsExpandedJobDetailsProperty, value); }
        }

        // :: Unit Tab -- Expander - Publish Settings

        public static DependencyProperty IsExpandedPublishSettingsProperty = DependencyProperty.Register(
            "IsExpandedPublishSettings", typeof(bool), typeof(UnitTabViewModel));

        public bool IsExpandedPublishSettings
        {
            get { return (bool)GetValue(IsExpandedPublishSettingsProperty); }
            set { SetValue(IsExpandedPublishSettingsProperty, value); }
        }

        /// <summary>
        /// A computed property with no dependency property behind it. Bindings learn of a change
        /// only because OnIsUsePreviouslySolvedProjectChanged raises PropertyChanged for this name.
        /// </summary>
        public bool IsExpanderEnabled
        {
            get
            {
                return !IsUsePreviouslySolvedProject;
            }
        }

        // :: Unit Tab -- Options TreeView

        public static readonly DependencyProperty SelOptsControlProperty = DependencyProperty.Register(
            "SelOptsControl", typeof(ucSelectOptions), typeof(UnitTabViewModel));

        /// <summary>
        /// Holds the options tree control itself. UpdateSelOptsControl and ClearSelOptsControl use
        /// it without a null check, so it must be assigned before any command that loads a source
        /// or project file runs.
        /// </summary>
        public ucSelectOptions SelOptsControl
        {
            get { return (ucSelectOptions)GetValue(SelOptsControlProperty); }
            set { SetValue(SelOptsControlProperty, value); }
        }

        /// <summary>
        /// First notifies the computed IsExpanderEnabled, then sets both expanders. When the box is
        /// unchecked, both open first and each one closes again if its general-settings flag is on.
        /// For example, with publish general on and job general off, job details end up expanded
        /// and publish settings collapsed.
        /// </summary>
        private static void OnIsUsePreviouslySolvedProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var vm = (UnitTabViewModel)d;
            vm.RaisePropertyChanged(nameof(vm.IsExpanderEnabled));

            if (vm.IsUsePreviouslySolvedProject)
            {
                // Collapse all the Job Details and Publish Settings because the user does not need to supply any info not already specified in the preexisting garberen.xml file

                vm.IsExpandedJobDetails = false;
                vm.IsExpandedPublishSettings = false;
            }
            else
            {
                // Expand them all :: Then collapse any that we can check what the user has set for the common "set for all units" settings

                vm.IsExpandedJobDetails = true;
                vm.IsExpandedPublishSettings = true;

                if (vm.IsUseGeneralSettingsForPublishSection)
                    vm.IsExpandedPublishSettings = false;

                if (vm.IsUseGeneralSettingsForJobSection)
                    vm.IsExpandedJobDetails = false;
            }
        }

        /// <summary>
        /// Reads the unit system at the moment of each change, so switching units does not recheck
        /// a value already entered. For example, "1200" typed in metric mode keeps no error after a
        /// switch to imperial until the text is edited.
        /// </summary>
        private static void OnVerticalUnitOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var vm = (UnitTabViewModel)d;
            string newValue = (string)e.NewValue;
            // In metric mode "-300" passes and "30.5" fails. In imperial mode "5'10\"" passes and
            // "5.5" fails. Empty or whitespace text passes in both modes.
            if ((MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve))
            {
                if (vm.IsValidInteger(newValue))
                {
                    vm.ClearErrors(nameof(vm.VerticalUnitOffset));
                }
                else
                {
                    vm.AddError(nameof(vm.VerticalUnitOffset), UnitMetricMsgError);
                }
            }
            else
            {


                if (vm.IsValidFeetInchFormat(newValue))
                {
                    vm.ClearErrors(nameof(vm.VerticalUnitOffset));
                }
                else
                {
                    vm.AddError(nameof(vm.VerticalUnitOffset), UnitImperialMsgError);
                }
            }
        }

        /// <summary>
        /// Follows the same rules as OnVerticalUnitOffsetChanged, applied to the front-back offset.
        /// The two callbacks must be changed together to keep the offsets consistent.
        /// </summary>
        private static void OnFrontBackUnitOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var vm = (UnitTabViewModel)d;
            string newValue = (string)e.NewValue;
            if ((MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve))
            {
                if (vm.IsValidInteger(newValue))
                {

                    vm.ClearErrors(nameof(vm.FrontBackUnitOffset));
                }
                else
                {
                    vm.AddError(nameof(vm.FrontBackUnitOffset), UnitMetricMsgError);
                }
            }
            else
            {
                if (vm.IsValidFeetInchFormat(newValue))
                {
                    vm.ClearErrors(nameof(vm.FrontBackUnitOffset));
                }
                else
                {
                    vm.AddError(nameof(vm.FrontBackUnitOffset), UnitImperialMsgError);
                }
            }
        }

        /// <summary>
        /// A path that exists but has another extension, such as a .rfa file, gets
        /// msgProjectFileNotExist rather than a separate message. This matches ValidateProjectFile,
        /// which the constructor calls.
        /// </summary>
        private static void OnProjectFileChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnProjectFileChanged)}");

            string newValue = (string)e.NewValue;
            var vm = (UnitTabViewModel)d;
            if (string.IsNullOrEmpty(newValue))
            {
                vm.AddError(nameof(vm.ProjectFile), msgProjectFileEmpty);
            }
            else
            {
                // The extension is compared ignoring case, so "plan.rvt" and "plan.RVT" both pass.
                if (File.Exists(newValue) && string.Equals(Path.GetExtension(newValue), ".rvt", StringComparison.OrdinalIgnoreCase))
                {
                    vm.ClearErrors(nameof(vm.ProjectFile));
                }
                else
                {
                    vm.AddError(nameof(vm.ProjectFile), msgProjectFileNotExist);
                }
            }
        }

        /// <summary>
        /// Repeats the logic of ValidateJobLocation for a changed value, so any rule added to one
        /// of them must be added to the other.
        /// </summary>
        private static void OnJobLocationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnJobLocationChanged)}");

            string newValue = (string)e.NewValue;
            var vm = (UnitTabViewModel)d;

            // clear the errors if using general settings // or if using a previously solved project
            if (vm.IsUseGeneralSettingsForJobSection || vm.IsUsePreviouslySolvedProject)
            {
                vm.ClearErrors(nameof(vm.JobLocation));
            }
            else
            {
                if (string.IsNullOrEmpty(newValue))
                {
                    vm.AddError(nameof(vm.JobLocation), msgJobLocationEmpty);
                }
                else
                {
                    // Directory.Exists returns false for a file path and for paths it cannot read,
                    // so both of these get msgJobLocationNotExist.
                    if (Directory.Exists(newValue))
                    {
                        vm.ClearErrors(nameof(vm.JobLocation));
                    }
                    else
                    {
                        vm.AddError(nameof(vm.JobLocation), msgJobLocationNotExist);
                    }
                }
            }
        }

        /// <summary>
        /// This output field is gated on the job-section flag, not the publish flag, and neither
        /// flag's callback rechecks it. Its error state therefore follows only its own most recent
        /// change.
        /// </summary>
        private static void OnOutputLocationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnOutputLocationChanged)}");

            string newValue = (string)e.NewValue;
            var vm = (UnitTabViewModel)d;

            // clear the errors if using general settings  // or if using a previously solved project
            if (vm.IsUseGeneralSettingsForJobSection || vm.IsUsePreviouslySolvedProject)
            {
                vm.ClearErrors(nameof(vm.OutputLocation));
            }
            else
            {
                if (string.IsNullOrEmpty(newValue))
                {
                    vm.AddError(nameof(vm.OutputLocation), msgOutputLocationEmpty);
                }
                else
                {
                    // Accepts the "*Job Folder*" placeholder set by the default and by
                    // OutputLocationCustomCommand, so going back to the placeholder clears any
                    // earlier "does not exist" error.
                    if (Directory.Exists(newValue) || newValue == "*Job Folder*")
                    {
                        vm.ClearErrors(nameof(vm.OutputLocation));
                    }
                    else
                    {
                        vm.AddError(nameof(vm.OutputLocation), msgOutputLocationNotExist);
                    }
                }
            }
        }

        /// <summary>
        /// Only emptiness is checked. Any non-empty text, including the "*Job Name*" placeholder,
        /// clears the error.
        /// </summary>
        private static void OnOutputNameChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnOutputNameChanged)}");

            string newValue = (string)e.NewValue;
            var vm = (UnitTabViewModel)d;

            // clear the errors if using general settings  // or if using a previously solved project
            if (vm.IsUseGeneralSettingsForJobSection || vm.IsUsePreviouslySolvedProject)
            {
                vm.ClearErrors(nameof(vm.OutputName));
            }
            else
            {
                if (string.IsNullOrEmpty(newValue))
                {
                    vm.AddError(nameof(vm.OutputName), msgOutputNameEmpty);
                }
                else
                {
                    vm.ClearErrors(nameof(vm.OutputName));
                }
            }
        }

        /// <summary>
        /// Applies the same rules as ValidateJobName. Either of them may be the last to run, so
        /// both must be kept in step.
        /// </summary>
        private static void OnJobNameChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnJobNameChanged)}");

            string newValue = (string)e.NewValue;
            var vm = (UnitTabViewModel)d;

            // clear the errors if using general settings  // or if using a previously solved project
            if (vm.IsUseGeneralSettingsForJobSection || vm.IsUsePreviouslySolvedProject)
            {
                vm.ClearErrors(nameof(vm.JobName));
            }
            else
            {
                if (string.IsNullOrEmpty(newValue))
                {
                    vm.AddError(nameof(vm.JobName), msgJobNameEmpty);
                }
                else
                {
                    vm.ClearErrors(nameof(vm.JobName));
                }
            }
        }

        /// <summary>
        /// Checking the publish box revalidates JobLocation and JobName, and clears the OutputLocation
        /// and OutputName errors. Unchecking
        /// it revalidates only JobLocation and JobName, so OutputLocation and OutputName errors
        /// come back only on their next value change.
        /// </summary>
        private static void OnIsUseGeneralSettingsForPublishSectionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OnIsUseGeneralSettingsForPublishSectionChanged)}");

            var vm = (UnitTabViewModel)d;
            // Both branches run ValidateJobLocation and ValidateJobName, so the result for those
            // two fields depends on the job-section and previously-solved flags, not on the new
            // value here.
            if ((bool)e.NewValue)
            {
                // When checked, revalidate the job fields, which stay required while the job
                // section has its own values
                vm.ValidateJobLocation(vm.JobLocation);
                vm.ClearErrors(nameof(vm.OutputLocation));
                vm.ClearErrors(nameof(vm.OutputName));
                vm.ValidateJobName(vm.JobName);

                // we collapse the settings because the user doesn't need to specify any options
                vm.IsExpandedPublishSettings = false;
            }
            else
            {
                // When unchecked, re-validate the current form values
                vm.ValidateJobLocation(vm.JobLocation);
                // These validators gate on IsUseGeneralSettingsForJobSection, so they run the full
                // checks only when the job section has its own values.
                vm.ValidateJobName(vm.JobName);

                // we expand the settings so the user can access their options
                vm.IsExpandedPublishSettings = true;

            }
        }

        /// <summary>
        /// Changes the expander and revalidates JobLocation and JobName when this flag flips.
        /// </summary>
        private static void IsUseGeneralSettingsForJobSectionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(IsUseGeneralSettingsForJobSectionChanged)}");

            var vm = (UnitTabViewModel)d;
            // WPF runs this callback after the new value is stored, so the validators already see
            // the flipped flag. For example, turning the flag off while JobName is empty adds
            // msgJobNameEmpty at once.
            vm.ValidateJobLocation(vm.JobLocation);
            vm.ValidateJobName(vm.JobName);
            if ((bool)e.NewValue)
                vm.IsExpandedJobDetails = false;
            else
            {
                vm.IsExpandedJobDetails = true;
            }
        }


        #region ERROR VALIDATORS

        /// <summary>
        /// Whitespace-only text counts as valid, the same as empty text, so a field holding "   "
        /// shows no error.
        /// </summary>
        bool IsValidFeetInchFormat(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return true; // Allow empty input, so user can clear it

            // Whole feet with an optional minus sign, then an apostrophe, then one or two inch
            // digits where a two-digit value must start with 0 or 1, then a double quote, with
            // nothing else around it. "5'10\"", "-0'6\"" and "5'9\"" match; "5'10" and "5' 10\""
            // do not.
            string pattern = @"^(-?\d+)'[0-1]?\d\""$";
            // The 250 ms timeout makes Regex.IsMatch throw RegexMatchTimeoutException if matching
            // runs longer; that exception is not caught in this method.
            return System.Text.RegularExpressions.Regex.IsMatch(input, pattern, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromMilliseconds(250));
        }

        bool IsValidInteger(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return true; // Allow empty input, so user can clear it

            // Accepts an optional leading minus followed by one or more digits, with no sign,
            // spaces or decimals elsewhere. "-300" passes; "+300" and "300.0" fail.
            string pattern = @"^-?\d+$";
            return System.Text.RegularExpressions.Regex.IsMatch(input, pattern, System.Text.RegularExpressions.RegexOptions.None, TimeSpan.FromMilliseconds(250));
        }
        #endregion

        #region ERROR HANDLERS

        /// <summary>
        /// A message already held for the property is not added again, and ErrorsChanged is raised
        /// only when the message changes. A new message replaces the earlier one.
        /// </summary>
        void AddError(string propertyName, string errorMessage)
        {
            // The list is created the first time a property gets an error, so a key in _errors
            // always means at least one message is held.
            if (!_errors.ContainsKey(propertyName))
                _errors[propertyName] = new List<string>();

            // If a different message is already held (for example "does not exist" when the path
            // then becomes empty), the list is emptied and refilled, so the property ends with
            // only the new message.
            if (!_errors[propertyName].Contains(errorMessage))
            {
                _errors[propertyName].Clear();
                _errors[propertyName].Add(errorMessage);
                ErrorsChanged?.Invoke(this, new System.ComponentModel.DataErrorsChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Removes the key itself rather than emptying its list, so HasErrors turns false once
        /// every property is cleared. The event is raised only when something was actually removed.
        /// </summary>
        void ClearErrors(string propertyName)
        {
            if (_errors.ContainsKey(propertyName))
            {
                _errors.Remove(propertyName);
                ErrorsChanged?.Invoke(this, new System.ComponentModel.DataErrorsChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// True whenever any property holds a message. This includes job fields whose sections are
        /// hidden behind a general-settings flag, but only while those fields are not cleared by
        /// their gate.
        /// </summary>
        public bool HasErrors => _errors.Any();

        public event EventHandler<System.ComponentModel.DataErrorsChangedEventArgs>? ErrorsChanged;

        /// <summary>
        /// For a property with errors, returns the dictionary's own list, so a caller holding it
        /// sees later replacements made by AddError. Any other name gets a new empty list.
        /// </summary>
        public System.Collections.IEnumerable GetErrors(string propertyName)
        {
            return _errors.ContainsKey(propertyName) ? _errors[propertyName] : new List<string>();
        }
        #endregion

        public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Raised only by explicit calls such as RefreshTooltips and the previously-solved
        /// callback. Dependency-property changes reach WPF bindings without this event.
        /// </summary>
        public void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Reloads the options tree from SourceFile. The flags must be set before
        /// UserControl_Loaded is called, because that call is what performs the load.
        /// </summary>
        void UpdateSelOptsControl()
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(UpdateSelOptsControl)}");

            // Need to clear control so that when selecting source file that has same configuration
            // (as was used on solve multi-family tab initial load) still displays option toggles
            // correctly. We want it to always reflect the configuration in the garberen.xml file.
            SelOptsControl.InitialLoadComplete = false;

            SelOptsControl.lspecFile = SourceFile; // this will remove any existing controls

            // loads all option sets, will fail if file chosen has no multi-family
            // elements so we need to give user a chance to choose and correct the source file path
            SelOptsControl.LoadUserSelections = Convert.ToBoolean("False");
            // Convert.ToBoolean parses these strings, so LoadUserSelections and ShowOptSets become
            // false and LoadFromSolveMultifamily becomes true.
            SelOptsControl.ShowOptSets = Convert.ToBoolean("False");
            SelOptsControl.LoadFromSolveMultifamily = Convert.ToBoolean("True");
            // Calls the control's Loaded handler directly, with a null sender and null event
            // arguments, to force a reload outside the normal WPF load.
            SelOptsControl.UserControl_Loaded(null, null);
        }

        /// <summary>
        /// Empties the option groups without touching the control's other settings.
        /// SelectProjectFileCommand uses it when no options should be shown.
        /// </summary>
        void ClearSelOptsControl()
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(ClearSelOptsControl)}");
            SelOptsControl.OptGroups.Clear();
        }

        /// <summary>
        /// Like OnJobLocationChanged, this gate checks the job-section flag.
        /// </summary>
        void ValidateJobLocation(string currentJobLocation)
        {
            // Used by the constructor and both general-settings callbacks, where no new value is
            // passed in, so each caller supplies the current JobLocation.
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(ValidateJobLocation)}");

            // clear the errors if using general settings  //or using a previously solved project
            if (this.IsUseGeneralSettingsForJobSection || this.IsUsePreviouslySolvedProject)
            {
                this.ClearErrors(nameof(this.JobLocation));
            }
            else
            {
                if (string.IsNullOrEmpty(currentJobLocation))
                    this.AddError(nameof(this.JobLocation), msgJobLocationEmpty);
                else if (Directory.Exists(currentJobLocation))
                    this.ClearErrors(nameof(this.JobLocation));
                else
                {
                    this.AddError(nameof(this.JobLocation), msgJobLocationNotExist);
                }
            }
        }

        /// <summary>
        /// Not gated on any flag, so a missing project file is always an error, even when the job
        /// or publish sections use general settings.
        /// </summary>
        void ValidateProjectFile(string currentProjectFile)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(ValidateProjectFile)}");

            if (string.IsNullOrEmpty(currentProjectFile))
                this.AddError(nameof(this.ProjectFile), msgProjectFileEmpty);
            else if (File.Exists(currentProjectFile) && string.Equals(Path.GetExtension(currentProjectFile), ".rvt", StringComparison.OrdinalIgnoreCase))
                this.ClearErrors(nameof(this.ProjectFile));
            else
            {
                this.AddError(nameof(this.ProjectFile), msgProjectFileNotExist);
            }
        }

        /// <summary>
        /// Gated on the job-section flag, like ValidateJobLocation.
        /// </summary>
        void ValidateJobName(string currentJobName)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(ValidateJobName)}");

            // clear the errors if using general settings  //or using a previously solved project
            if (this.IsUseGeneralSettingsForJobSection || this.IsUsePreviouslySolvedProject)
            {
                this.ClearErrors(nameof(this.JobName));
            }
            else
            {
                // As with OnJobNameChanged, only emptiness is checked; whitespace-only names count
                // as non-empty and pass.
                if (string.IsNullOrEmpty(currentJobName))
                    this.AddError(nameof(this.JobName), msgJobNameEmpty);
                else
                {
                    this.ClearErrors(nameof(this.JobName));
                }
            }
        }

        #region Commands

        /// <summary>
        /// Each read builds a new RelayCommand, and CanExecute is always true, so the button is
        /// never disabled.
        /// </summary>
        public System.Windows.Input.ICommand SelectJobLocationCommand
        {
            get
            {
                return new RelayCommand(SelectJobLocationCommand_Execute, SelectJobLocationCommand_CanExecute);
            }
        }

        private bool SelectJobLocationCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectJobLocationCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(SelectJobLocationCommand_Execute)}");

            // Opens the folder picker at the current JobLocation. An empty or missing path leaves
            // the dialog at its own starting folder.
            var dialog = new System.Windows.Forms.FolderBrowserDialog
            {
                SelectedPath = this.JobLocation
            };

            // Only OK writes the path back, and that assignment runs OnJobLocationChanged. Cancel
            // leaves JobLocation and its error unchanged.
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                this.JobLocation = dialog.SelectedPath;
        }

        /// <summary>
        /// Lets the user choose garberen.xml directly. The options tree is then reloaded from it
        /// whatever IsUsePreviouslySolvedProject is set to.
        /// </summary>
        public System.Windows.Input.ICommand SelectSourceFileCommand
        {
            get
            {
                return new RelayCommand(SelectSourceFileCommand_Execute, SelectSourceFileCommand_CanExecute);
            }
        }

        private bool SelectSourceFileCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectSourceFileCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(SelectSourceFileCommand_Execute)}");

            // The filter matches only files named exactly garberen.xml.
            var openFileDlg = new System.Windows.Forms.OpenFileDialog
            {
                Title = "Select GarbeRen.xml File",
                Filter = "garberen.xml files (garberen.xml)|garberen.xml"
            };

            // SourceFile is set before UpdateSelOptsControl runs, because that method reads the
            // path from it.
            if (openFileDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                this.SourceFile = openFileDlg.FileName;
                UpdateSelOptsControl();
            }
        }

        /// <summary>
        /// Choosing a project file also sets SourceFile, replacing any garberen.xml the user picked
        /// earlier through SelectSourceFileCommand.
        /// </summary>
        public System.Windows.Input.ICommand SelectProjectFileCommand
        {
            get
            {
                return new RelayCommand(SelectProjectFileCommand_Execute, SelectProjectFileCommand_CanExecute);
            }
        }

        private bool SelectProjectFileCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectProjectFileCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(SelectProjectFileCommand_Execute)}");

            // The filter only limits which files the dialog lists; OnProjectFileChanged still
            // checks the extension of whatever path comes back.
            var openFileDlg = new System.Windows.Forms.OpenFileDialog
            {
                Title = "Select Revit Project File",
                Filter = "Revit Project Files (*.rvt)|*.rvt"
            };

            if (openFileDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // This assignment runs OnProjectFileChanged, so the project file error is updated
                // before the source path is derived.
                this.ProjectFile = openFileDlg.FileName;

                // attempt to set based off project path selected (assumes same folder)
                this.SourceFile = System.IO.Path.Combine(new System.IO.FileInfo(openFileDlg.FileName)?.Directory?.FullName, "garberen.xml");

                // A previously solved project, or a missing garberen.xml, leaves the options tree
                // empty instead of loading it.
                if (this.IsUsePreviouslySolvedProject || !File.Exists(this.SourceFile))
                    ClearSelOptsControl(); // leave empty if a previously solved project is selected because we do not need it, or if the found source file empty
                else
                {
                    // Reached only when IsUsePreviouslySolvedProject is false and garberen.xml
                    // exists next to the project. For example, choosing C:\Jobs\A\plan.rvt loads
                    // C:\Jobs\A\garberen.xml.
                    UpdateSelOptsControl();
                }
            }
        }

        /// <summary>
        /// The lambda ignores the command parameter, because SelectOutputLocationsCommand_Execute
        /// takes none.
        /// </summary>
        public System.Windows.Input.ICommand SelectOutputLocationCommand
        {
            get
            {
                return new RelayCommand(x => { this.SelectOutputLocationsCommand_Execute(); }, SelectOutputLocationsCommand_CanExecute);
            }
        }

        private bool SelectOutputLocationsCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SelectOutputLocationsCommand_Execute()
        {
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(SelectOutputLocationsCommand_Execute)}");

            // Starts from the current OutputLocation, which may be the "*Job Folder*" placeholder
            // and not a real folder. On OK the chosen path replaces it and is validated by
            // OnOutputLocationChanged.
            var dialog = new System.Windows.Forms.FolderBrowserDialog();
            dialog.SelectedPath = this.OutputLocation;
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                this.OutputLocation = dialog.SelectedPath;
        }

        /// <summary>
        /// Puts OutputName in line with the state of IsOutPutNameCustom. Every assignment here goes
        /// through OnOutputNameChanged.
        /// </summary>
        public System.Windows.Input.ICommand OutputNameCustomCommand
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
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OutputNameCustomCommand_Execute)}");

            // When custom naming is off, the "*Job Name*" placeholder comes back. When it is on,
            // OutputName starts as a copy of the current JobName; if JobName is empty and the job
            // section has its own values, the copy gets msgOutputNameEmpty.
            if (this.IsOutPutNameCustom == false)
            {
                OutputName = "*Job Name*";
            }
            else
            {
                OutputName = JobName;
            }
        }

        /// <summary>
        /// Works like OutputNameCustomCommand, but for the output folder.
        /// </summary>
        public System.Windows.Input.ICommand OutputLocationCustomCommand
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
            Logger.LogDebug($"{nameof(UnitTabViewModel)}.{nameof(OutputLocationCustomCommand_Execute)}");

            // When custom location is off, the placeholder comes back, which
            // OnOutputLocationChanged always accepts. When it is on, OutputLocation copies
            // JobLocation, so an empty or missing job folder also becomes an output location error
            // while the job section has its own values.
            if (this.IsOutPutLocationCustom == false)
            {
                OutputLocation = "*Job Folder*";
            }
            else
            {
                OutputLocation = JobLocation;
            }
        }
        #endregion
    }
}
