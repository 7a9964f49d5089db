/*
 * Records one solve run as a WPF DependencyObject so the fields can be bound in the UI. It holds
 * the solve type, project and output paths, user, timings, the selected option set and export
 * flags, and two kinds of failure messages. The constructor stamps the start time.
 * UpdateSolveHistory later turns the record into a SolveLogRevitDto, converting child collections
 * through their mappers and factory, and writes it to the solve history XML at the given path.
 * ParseSolveLogDateTime reads timestamps back in the shared TimeFormat. Both static-style helpers
 * log exceptions as warnings instead of throwing.
 */
using GarbeRen.Common;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit.Models
{
    public class SolveLog : DependencyObject
    {
        /// <summary>
        /// Taken from SolveHistoryUtils, so ParseSolveLogDateTime accepts exactly that format and
        /// no other.
        /// </summary>
        public static readonly string TimeFormat = SolveHistoryUtils.TimeFormat;

        //legacy and core logging properties
        public static DependencyProperty FailedProperty =
            DependencyProperty.Register("Failed", typeof(bool), typeof(SolveLog));
        /// <summary>
        /// Like every property in this class, Failed is backed by a dependency property registered
        /// without metadata. Until it is set, it reads as its type's default (false here, null for
        /// strings and collections). Because GetValue and SetValue check dispatcher access, it must
        /// be used on the thread that created the object.
        /// </summary>
        public bool Failed
        {
            get { return (bool)GetValue(FailedProperty); }
            set { SetValue(FailedProperty, value); }
        }

        public static DependencyProperty SolveTypeProperty =
            DependencyProperty.Register("SolveType", typeof(SolveRequest), typeof(SolveLog));
        /// <summary>
        /// When written to history, this is cast to int and stored as a string. Old records
        /// therefore depend on the numeric values of SolveRequest staying the same.
        /// </summary>
        public SolveRequest SolveType
        {
            get { return (SolveRequest)GetValue(SolveTypeProperty); }
            set { SetValue(SolveTypeProperty, value); }
        }

        public static DependencyProperty ProjectFileNameProperty =
            DependencyProperty.Register("ProjectFileName", typeof(string), typeof(SolveLog));
        public string ProjectFileName
        {
            get { return (string)GetValue(ProjectFileNameProperty); }
            set { SetValue(ProjectFileNameProperty, value); }
        }

        public static DependencyProperty SolvedFilePathProperty =
            DependencyProperty.Register("SolvedFilePath", typeof(string), typeof(SolveLog));
        public string SolvedFilePath
        {
            get { return (string)GetValue(SolvedFilePathProperty); }
            set { SetValue(SolvedFilePathProperty, value); }
        }

        public static DependencyProperty UserProperty =
            DependencyProperty.Register("User", typeof(string), typeof(SolveLog));
        public string User
        {
            get { return (string)GetValue(UserProperty); }
            set { SetValue(UserProperty, value); }
        }

        public static DependencyProperty GarbeRenFailureMessagesProperty =
            DependencyProperty.Register("GarbeRenFailureMessages", typeof(List<FailureMessage>), typeof(SolveLog));
        /// <summary>
        /// These messages are converted with GarbeRen.Common.FailureMessageMapper.
        /// RevitFailureMessages below uses FailureMessageModelMapper instead, and the two lists end
        /// up in separate DTO collections.
        /// </summary>
        public List<FailureMessage> GarbeRenFailureMessages
        {
            get { return (List<FailureMessage>)GetValue(GarbeRenFailureMessagesProperty); }
            set { SetValue(GarbeRenFailureMessagesProperty, value); }
        }

        public static DependencyProperty RevitFailureMessagesProperty =
             DependencyProperty.Register("RevitFailureMessages", typeof(List<FailureMessageModel>), typeof(SolveLog));
        public List<FailureMessageModel> RevitFailureMessages
        {
            get { return (List<FailureMessageModel>)GetValue(RevitFailureMessagesProperty); }
            set { SetValue(RevitFailureMessagesProperty, value); }
        }

        public static DependencyProperty StartTimeProperty =
             DependencyProperty.Register("StartTime", typeof(DateTime), typeof(SolveLog));
        /// <summary>
        /// Set to the local DateTime.Now by the constructor. UpdateSolveHistory measures the
        /// recorded duration from this value.
        /// </summary>
        public DateTime StartTime
        {
            get { return (DateTime)GetValue(StartTimeProperty); }
            set { SetValue(StartTimeProperty, value); }
        }

        public static DependencyProperty FinishTimeProperty =
             DependencyProperty.Register("FinishTime", typeof(DateTime), typeof(SolveLog));
        public DateTime FinishTime
        {
            get { return (DateTime)GetValue(FinishTimeProperty); }
            set { SetValue(FinishTimeProperty, value); }
        }

        public static DependencyProperty SolveTimeProperty =
             DependencyProperty.Register("SolveTime", typeof(double), typeof(SolveLog));
        public double SolveTime
        {
            get { return (double)GetValue(SolveTimeProperty); }
            set { SetValue(SolveTimeProperty, value); }
        }

        //GarbeRen main Solve Window logging properties
        public static DependencyProperty OptionSetProperty =
            DependencyProperty.Register("OptionSet", typeof(string), typeof(SolveLog));
        /// <summary>
        /// The constructor does not set this, so it stays null unless assigned before
        /// UpdateSolveHistory copies it.
        /// </summary>
        public string OptionSet
        {
            get { return (string)GetValue(OptionSetProperty); }
            set { SetValue(OptionSetProperty, value); }
        }

        public static DependencyProperty SelectedOptionsProperty =
            DependencyProperty.Register("SelectedOptions", typeof(ObservableCollection<OptSel>), typeof(SolveLog));
        /// <summary>
        /// Each entry is converted with OptSelFactory.CreateOptSelDto when the history is written.
        /// The constructor sets a non-null empty collection.
        /// </summary>
        public ObservableCollection<OptSel> SelectedOptions
        {
            get { return (ObservableCollection<OptSel>)GetValue(SelectedOptionsProperty); }
            set { SetValue(SelectedOptionsProperty, value); }
        }

        public static DependencyProperty ExportFBXProperty =
             DependencyProperty.Register("ExportFBX", typeof(bool), typeof(SolveLog));
        /// <summary>
        /// This flag and the other export and routine flags below are copied one-to-one onto the
        /// DTO.
        /// </summary>
        public bool ExportFBX
        {
            get { return (bool)GetValue(ExportFBXProperty); }
            set { SetValue(ExportFBXProperty, value); }
        }

        public static DependencyProperty ExportIFCProperty =
             DependencyProperty.Register("ExportIFC", typeof(bool), typeof(SolveLog));
        public bool ExportIFC
        {
            get { return (bool)GetValue(ExportIFCProperty); }
            set { SetValue(ExportIFCProperty, value); }
        }

        public static DependencyProperty ExportXrayProperty =
             DependencyProperty.Register("ExportXray", typeof(bool), typeof(SolveLog));
        public bool ExportXray
        {
            get { return (bool)GetValue(ExportXrayProperty); }
            set { SetValue(ExportXrayProperty, value); }
        }

        public static DependencyProperty MirrorProperty =
             DependencyProperty.Register("Mirror", typeof(bool), typeof(SolveLog));
        public bool Mirror
        {
            get { return (bool)GetValue(MirrorProperty); }
            set { SetValue(MirrorProperty, value); }
        }

        public static DependencyProperty CollectDetailsProperty =
             DependencyProperty.Register("CollectDetails", typeof(bool), typeof(SolveLog));
        public bool CollectDetails
        {
            get { return (bool)GetValue(CollectDetailsProperty); }
            set { SetValue(CollectDetailsProperty, value); }
        }

        public static DependencyProperty ExecuteRoutinesProperty =
             DependencyProperty.Register("ExecuteRoutines", typeof(bool), typeof(SolveLog));
        public bool ExecuteRoutines
        {
            get { return (bool)GetValue(ExecuteRoutinesProperty); }
            set { SetValue(ExecuteRoutinesProperty, value); }
        }

        public static DependencyProperty ExportPDFProperty =
             DependencyProperty.Register("ExportPDF", typeof(bool), typeof(SolveLog));
        public bool ExportPDF
        {
            get { return (bool)GetValue(ExportPDFProperty); }
            set { SetValue(ExportPDFProperty, value); }
        }

        //legacy UI properties
        public static DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SolveLog));
        /// <summary>
        /// Nullable, so a tri-state checkbox can bind to it. SolveLogGroup.CheckAllSolveLogs only
        /// ever sets it to true or false.
        /// </summary>
        public bool? IsChecked
        {
            get { return (bool?)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(SolveLog));
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        /// <summary>
        /// Construct this when the solve begins, because StartTime is taken here. Strings start
        /// empty, and the three collections start non-null, so the mapping loops in
        /// UpdateSolveHistory do not meet a null list.
        /// </summary>
        public SolveLog(SolveRequest _type)
        {
            SolveType = _type;
            StartTime = DateTime.Now;
            ProjectFileName = "";
            SolvedFilePath = "";
            User = "";
            SelectedOptions = new ObservableCollection<OptSel>();
            RevitFailureMessages = new List<FailureMessageModel>();
            GarbeRenFailureMessages = new List<FailureMessage>();
        }

        /// <summary>
        /// Parsing uses InvariantCulture and must match TimeFormat exactly. Null, empty or
        /// mismatched text raises inside the try, is logged as a warning, and yields
        /// DateTime.MinValue. Callers should treat MinValue as "unparseable" rather than as a real
        /// time.
        /// </summary>
        public static DateTime ParseSolveLogDateTime(string _dt)
        {
            Logger.LogDebug($"{nameof(SolveLog)}.{nameof(ParseSolveLogDateTime)}");
            try { return DateTime.ParseExact(_dt, TimeFormat, CultureInfo.InvariantCulture); }
            catch (Exception e) { Logger.LogWarning(e); return DateTime.MinValue; }
        }

        /// <summary>
        /// Data access for the path is initialised before the DTO is built and written, so the
        /// write targets that file. Any exception, from initialisation, mapping or the write, is
        /// logged as a warning and swallowed. The caller gets no signal that the history was not
        /// updated.
        /// </summary>
        public void UpdateSolveHistory(string _path)
        {
            Logger.LogDebug($"{nameof(SolveLog)}.{nameof(UpdateSolveHistory)}");
            try
            {
                //initialize solve history xml
                garbeRenXmlStateService.InitializeSolveHistoryXmlDataAccess(_path);

                //map solvelog to data object to submit to solve history
                var logItem = new SolveLogRevitDto(((int)SolveType).ToString())
                {
                    // FinishTime and SolveTime are both computed from DateTime.Now at call time,
                    // so this should be called right after the solve ends. For example, a start at
                    // 10:00:00 and a call at 10:02:30 gives a duration of 2.5. DateTime.Now is
                    // read twice, so the two values can differ by a few ticks.
                    Failed = Failed,
                    ProjectFileName = ProjectFileName,
                    SolvedFilePath = SolvedFilePath,
                    User = User,
                    StartTime = StartTime,
                    FinishTime = DateTime.Now,

                    //double precision 2, aka 123.28 not 123.2856842 (solveworker millisecond results)
                    SolveTime = Math.Round((DateTime.Now - StartTime).TotalMinutes, 2),

                    OptionSet = OptionSet,

                    ExportFBX = ExportFBX,
                    ExportIFC = ExportIFC,
                    ExportXray = ExportXray,
                    Mirror = Mirror,
                    CollectDetails = CollectDetails,
                    ExecuteRoutines = ExecuteRoutines,
                    ExportPDF = ExportPDF
                };

                //map GarbeRen Options
                foreach (var _option in SelectedOptions) logItem.SelectedOptions.Add(OptSelFactory.CreateOptSelDto(_option));

                //map Revit Failure Messages
                foreach (var item in RevitFailureMessages)
                {
                    // A new mapper is created for each message. Only its MapToDto result is kept.
                    var _fm = new FailureMessageModelMapper();
                    logItem.RevitFailureMessages.Add(_fm.MapToDto(item));
                }

                //map GarbeRen Failure Messages
                foreach (var item in GarbeRenFailureMessages)
                {
                    // The full namespace selects the GarbeRen.Common mapper for the aliased
                    // FailureMessage type.
                    var _fm = new GarbeRen.Common.FailureMessageMapper();
                    logItem.GarbeRenFailureMessages.Add(_fm.MapToDto(item));
                }

                //update solve history
                GarbeRenXml.UpdateSolveHistory(_path, logItem);
            }
            catch (Exception e) { Logger.LogWarning(e); }
        }
    }
}
