/*
 * Records one solve run, both for display and for the solve history file. Each field is a WPF
 * dependency property registered without metadata, so the UI can bind to it and it holds its
 * type's default (false, zero, DateTime.MinValue or null) until set. The constructor stamps
 * StartTime and supplies empty strings and collections. Callers then fill in details and flags,
 * and finally call UpdateSolveHistory with a path, which copies everything into a SolveLogRevitDto
 * for the shared XML service. ParseSolveLogDateTime reads times in the same TimeFormat back into
 * DateTime values.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Services;
using GarbeRen.DataIsolation.Services.Solve;

namespace GarbeRen.Revit.Models;

public class SolveLog : DependencyObject
{
    /// <summary>
    /// Copied once, at type initialisation, from SolveHistoryUtils, so ParseSolveLogDateTime
    /// expects exactly the pattern those helpers define.
    /// </summary>
    public static readonly string TimeFormat = SolveHistoryUtils.TimeFormat;

    /// <summary>
    /// Registered without PropertyMetadata, so Failed reads false until set; UpdateSolveHistory
    /// copies whatever value is present at the moment it runs.
    /// </summary>
    public static DependencyProperty FailedProperty = DependencyProperty.Register("Failed", typeof(bool), typeof(SolveLog));
    public bool Failed
    {
        get
        {
            return (bool)GetValue(FailedProperty);
        }
        set
        {
            SetValue(FailedProperty, value);
        }
    }

    /// <summary>
    /// SolveRequest goes into the history as its integer value turned into text, so the numeric
    /// values of its members are what the history file keeps.
    /// </summary>
    public static DependencyProperty SolveTypeProperty = DependencyProperty.Register("SolveType", typeof(SolveRequest), typeof(SolveLog));
    public SolveRequest SolveType
    {
        get
        {
            return (SolveRequest)GetValue(SolveTypeProperty);
        }
        set
        {
            SetValue(SolveTypeProperty, value);
        }
    }

    public static DependencyProperty ProjectFileNameProperty = DependencyProperty.Register("ProjectFileName", typeof(string), typeof(SolveLog));
    public string ProjectFileName
    {
        get
        {
            return (string)GetValue(ProjectFileNameProperty);
        }
        set
        {
            SetValue(ProjectFileNameProperty, value);
        }
    }

    public static DependencyProperty SolvedFilePathProperty = DependencyProperty.Register("SolvedFilePath", typeof(string), typeof(SolveLog));
    public string SolvedFilePath
    {
        get
        {
            return (string)GetValue(SolvedFilePathProperty);
        }
        set
        {
            SetValue(SolvedFilePathProperty, value);
        }
    }

    public static DependencyProperty UserProperty = DependencyProperty.Register("User", typeof(string), typeof(SolveLog));
    public string User
    {
        get
        {
            return (string)GetValue(UserProperty);
        }
        set
        {
            SetValue(UserProperty, value);
        }
    }

    /// <summary>
    /// The two failure lists use different element types, and UpdateSolveHistory maps each one to
    /// DTOs with its own mapper.
    /// </summary>
    public static DependencyProperty GarbeRenFailureMessagesProperty = DependencyProperty.Register("GarbeRenFailureMessages", typeof(List<GarbeRen.Common.Models.FailureMessage>), typeof(SolveLog));
    public List<GarbeRen.Common.Models.FailureMessage> GarbeRenFailureMessages
    {
        get
        {
            return (List<GarbeRen.Common.Models.FailureMessage>)GetValue(GarbeRenFailureMessagesProperty);
        }
        set
        {
            SetValue(GarbeRenFailureMessagesProperty, value);
        }
    }

    public static DependencyProperty RevitFailureMessagesProperty = DependencyProperty.Register("RevitFailureMessages", typeof(List<FailureMessageModel>), typeof(SolveLog));
    public List<FailureMessageModel> RevitFailureMessages
    {
        get
        {
            return (List<FailureMessageModel>)GetValue(RevitFailureMessagesProperty);
        }
        set
        {
            SetValue(RevitFailureMessagesProperty, value);
        }
    }

    /// <summary>
    /// Set to DateTime.Now by the constructor, so the measured solve time runs from creating this
    /// log until UpdateSolveHistory is called.
    /// </summary>
    public static DependencyProperty StartTimeProperty = DependencyProperty.Register("StartTime", typeof(DateTime), typeof(SolveLog));
    public DateTime StartTime
    {
        get
        {
            return (DateTime)GetValue(StartTimeProperty);
        }
        set
        {
            SetValue(StartTimeProperty, value);
        }
    }

    /// <summary>
    /// FinishTime and SolveTime are not filled by this class; UpdateSolveHistory computes fresh
    /// values for the DTO and leaves these two properties as they were.
    /// </summary>
    public static DependencyProperty FinishTimeProperty = DependencyProperty.Register("FinishTime", typeof(DateTime), typeof(SolveLog));
    public DateTime FinishTime
    {
        get
        {
            return (DateTime)GetValue(FinishTimeProperty);
        }
        set
        {
            SetValue(FinishTimeProperty, value);
        }
    }

    public static DependencyProperty SolveTimeProperty = DependencyProperty.Register("SolveTime", typeof(double), typeof(SolveLog));
    public double SolveTime
    {
        get
        {
            return (double)GetValue(SolveTimeProperty);
        }
        set
        {
            SetValue(SolveTimeProperty, value);
        }
    }

    /// <summary>
    /// Not set by the constructor, so it stays null unless a caller assigns it, and in that case
    /// null is what goes into the DTO.
    /// </summary>
    public static DependencyProperty OptionSetProperty = DependencyProperty.Register("OptionSet", typeof(string), typeof(SolveLog));
    public string OptionSet
    {
        get
        {
            return (string)GetValue(OptionSetProperty);
        }
        set
        {
            SetValue(OptionSetProperty, value);
        }
    }

    public static DependencyProperty SelectedOptionsProperty = DependencyProperty.Register("SelectedOptions", typeof(ObservableCollection<GarbeRen.Common.Models.OptSel>), typeof(SolveLog));
    public ObservableCollection<GarbeRen.Common.Models.OptSel> SelectedOptions
    {
        get
        {
            return (ObservableCollection<GarbeRen.Common.Models.OptSel>)GetValue(SelectedOptionsProperty);
        }
        set
        {
            SetValue(SelectedOptionsProperty, value);
        }
    }

    public static DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(SolveLog));
    public bool ExportFBX
    {
        get
        {
            return (bool)GetValue(ExportFBXProperty);
        }
        set
        {
            SetValue(ExportFBXProperty, value);
        }
    }

    public static DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(SolveLog));
    public bool ExportIFC
    {
        get
        {
            return (bool)GetValue(ExportIFCProperty);
        }
        set
        {
            SetValue(ExportIFCProperty, value);
        }
    }

    public static DependencyProperty ExportXrayProperty = DependencyProperty.Register("ExportXray", typeof(bool), typeof(SolveLog));
    public bool ExportXray
    {
        get
        {
            return (bool)GetValue(ExportXrayProperty);
        }
        set
        {
            SetValue(ExportXrayProperty, value);
        }
    }

    public static DependencyProperty MirrorProperty = DependencyProperty.Register("Mirror", typeof(bool), typeof(SolveLog));
    public bool Mirror
    {
        get
        {
            return (bool)GetValue(MirrorProperty);
        }
        set
        {
            SetValue(MirrorProperty, value);
        }
    }

    public static DependencyProperty CollectDetailsProperty = DependencyProperty.Register("CollectDetails", typeof(bool), typeof(SolveLog));
    public bool CollectDetails
    {
        get
        {
            return (bool)GetValue(CollectDetailsProperty);
        }
        set
        {
            SetValue(CollectDetailsProperty, value);
        }
    }

    public static DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register("ExecuteRoutines", typeof(bool), typeof(SolveLog));
    public bool ExecuteRoutines
    {
        get
        {
            return (bool)GetValue(ExecuteRoutinesProperty);
        }
        set
        {
            SetValue(ExecuteRoutinesProperty, value);
        }
    }

    public static DependencyProperty ExportPDFProperty = DependencyProperty.Register("ExportPDF", typeof(bool), typeof(SolveLog));
    public bool ExportPDF
    {
        get
        {
            return (bool)GetValue(ExportPDFProperty);
        }
        set
        {
            SetValue(ExportPDFProperty, value);
        }
    }

    /// <summary>
    /// Typed bool?, so it reads null until assigned; SolveLogGroup.CheckAllSolveLogs sets it to a
    /// plain true or false on every log in a group.
    /// </summary>
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SolveLog));
    public bool? IsChecked
    {
        get
        {
            return (bool?)GetValue(IsCheckedProperty);
        }
        set
        {
            SetValue(IsCheckedProperty, value);
        }
    }

    public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SolveLog));
    public bool IsSelected
    {
        get
        {
            return (bool)GetValue(IsSelectedProperty);
        }
        set
        {
            SetValue(IsSelectedProperty, value);
        }
    }

    /// <summary>
    /// Only the type, start time, strings and collections are initialised; every boolean flag stays
    /// false and OptionSet stays null. As a DependencyObject, the instance belongs to the thread
    /// that creates it, and WPF rejects reads and writes of its properties from other threads.
    /// </summary>
    public SolveLog(SolveRequest _type)
    {
        SolveType = _type;
        StartTime = DateTime.Now;
        ProjectFileName = "";
        SolvedFilePath = "";
        User = "";
        SelectedOptions = new ObservableCollection<GarbeRen.Common.Models.OptSel>();
        RevitFailureMessages = new List<FailureMessageModel>();
        GarbeRenFailureMessages = new List<GarbeRen.Common.Models.FailureMessage>();
    }

    /// <summary>
    /// Parses exactly TimeFormat with the invariant culture, so the result does not depend on the
    /// machine's regional settings. Any failure, including null or text in another pattern, is
    /// logged as a warning and returns DateTime.MinValue instead of throwing, so callers should
    /// treat MinValue as a time that could not be read.
    /// </summary>
    public static DateTime ParseSolveLogDateTime(string _dt)
    {
        Logger.LogDebug($"{nameof(SolveLog)}.{nameof(ParseSolveLogDateTime)}");
        try
        {
            return DateTime.ParseExact(_dt, TimeFormat, CultureInfo.InvariantCulture);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
            return DateTime.MinValue;
        }
    }

    /// <summary>
    /// Writes this run as one entry in the solve history at _path. Errors anywhere (from the XML
    /// service, a mapper or a null collection) are caught and logged as warnings, so the caller
    /// gets no signal that the entry was not written.
    /// </summary>
    public void UpdateSolveHistory(string _path)
    {
        Logger.LogDebug($"{nameof(SolveLog)}.{nameof(UpdateSolveHistory)}");
        try
        {
            // Done first so that the history data access is set up for _path before the DTO is
            // built and handed to the update call at the end.
            GarbeRen.Common.GarbeRenXml.garbeRenXmlStateService.InitializeSolveHistoryXmlDataAccess(_path);
            // The DTO receives the solve type as its integer value in text form; a member with
            // value 3, for example, is stored as "3".
            var rsl = new SolveLogRevitDto(((int)SolveType).ToString());
            rsl.Failed = Failed;
            rsl.ProjectFileName = ProjectFileName;
            rsl.SolvedFilePath = SolvedFilePath;
            rsl.User = User;
            rsl.StartTime = StartTime;
            rsl.FinishTime = DateTime.Now;
            // Elapsed minutes since StartTime, rounded to two decimals: a start at 10:00:00 and a
            // call at 10:12:30 give 12.5.
            rsl.SolveTime = Math.Round((DateTime.Now - StartTime).TotalMinutes, 2);
            rsl.OptionSet = this.OptionSet;
            rsl.ExportFBX = ExportFBX;
            rsl.ExportIFC = ExportIFC;
            rsl.ExportXray = ExportXray;
            rsl.Mirror = Mirror;
            rsl.CollectDetails = CollectDetails;
            rsl.ExecuteRoutines = ExecuteRoutines;
            rsl.ExportPDF = ExportPDF;
            // Each source collection must be non-null here; a null one throws, the exception is
            // caught below, and the history entry is not written.
            foreach (var o in SelectedOptions)
            {
                rsl.SelectedOptions.Add(GarbeRen.Common.OptSelFactory.CreateOptSelDto(o));
            }
            foreach (var f in RevitFailureMessages)
            {
                var mapper = new FailureMessageModelMapper();
                rsl.RevitFailureMessages.Add(mapper.MapToDto(f));
            }
            foreach (var f in GarbeRenFailureMessages)
            {
                var mapper = new GarbeRen.Common.FailureMessageMapper();
                rsl.GarbeRenFailureMessages.Add(mapper.MapToDto(f));
            }
            // The DTO reaches the XML service only once it is fully built, and it is written to
            // the same path that was initialised above.
            GarbeRen.Common.GarbeRenXml.UpdateSolveHistory(_path, rsl);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }
}
