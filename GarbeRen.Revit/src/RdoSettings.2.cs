/*
 * Holds the RDO export settings and keeps them as indented JSON in a per-user local application
 * data file. Load reads and deserializes that file, and falls back to a new default instance when
 * the file is absent, blank, deserializes to null or throws. Save creates the folder and
 * overwrites the file; both methods log failures instead of rethrowing. The public properties are
 * plain get/set wrappers over private backing fields, so Json.NET writes and reads them by their
 * public names.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;

namespace GarbeRen.Revit;

/// <summary>
/// Persisted settings for the Revit RDO export pipeline. Lives at
/// %LOCALAPPDATA%\GarbeRen\GarbeRen for Revit\RdoSettings.json.
/// A missing, empty or unreadable file falls back to defaults.
/// </summary>
internal class RdoSettings
{
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _LastMasterPath;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private double _OptionGapFt;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private double _FileGapFt;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _OptionNameParam;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _PrefixParam;

    private static readonly string SettingsPath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "GarbeRen", "GarbeRen for Revit", "RdoSettings.json");

    /// <summary>
    /// Json.NET uses this parameterless constructor before applying JSON values, so any property
    /// missing from the file keeps these defaults (10 ft option gap, 300 ft file gap).
    /// </summary>
    public RdoSettings()
    {
        LastMasterPath = null;
        OptionGapFt = 10.0;
        FileGapFt = 300.0;
        OptionNameParam = null;
        PrefixParam = null;
    }

    public string LastMasterPath
    {
        get => _LastMasterPath;
        set => _LastMasterPath = value;
    }

    public double OptionGapFt
    {
        get => _OptionGapFt;
        set => _OptionGapFt = value;
    }

    public double FileGapFt
    {
        get => _FileGapFt;
        set => _FileGapFt = value;
    }

    public string OptionNameParam
    {
        get => _OptionNameParam;
        set => _OptionNameParam = value;
    }

    public string PrefixParam
    {
        get => _PrefixParam;
        set => _PrefixParam = value;
    }

    internal static RdoSettings Load()
    {
        Logger.LogDebug($"{nameof(RdoSettings)}.{nameof(Load)}");

        try
        {
            if (File.Exists(SettingsPath))
            {
                string json = File.ReadAllText(SettingsPath);
                if (!string.IsNullOrWhiteSpace(json))
                {
                    // A file holding the JSON literal null deserializes to null, which falls
                    // through to defaults.
                    RdoSettings loaded = JsonConvert.DeserializeObject<RdoSettings>(json);
                    if (loaded != null) return loaded;
                }
            }
        }
        catch (Exception ex)
        {
            // Sets and then clears the Visual Basic runtime error state around the log line, so
            // the swallowed exception does not linger there.
            ProjectData.SetProjectError(ex);
            Exception exception = ex;
            Logger.LogInfo($"{nameof(RdoSettings)}.{nameof(Load)}: failed - {exception.Message}");
            ProjectData.ClearProjectError();
        }

        return new RdoSettings();
    }

    internal void Save()
    {
        Logger.LogDebug($"{nameof(RdoSettings)}.{nameof(Save)}");

        try
        {
            // Creates the folder on first save and does nothing if it already exists.
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath));
            string json = JsonConvert.SerializeObject(this, Formatting.Indented);
            File.WriteAllText(SettingsPath, json);
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            Exception exception = ex;
            Logger.LogInfo($"{nameof(RdoSettings)}.{nameof(Save)}: failed - {exception.Message}");
            ProjectData.ClearProjectError();
        }
    }
}
