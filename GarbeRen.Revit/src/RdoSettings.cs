/*
 * Keeps five user settings, remembered paths, two gap distances in feet and two parameter names,
 * and persists them as indented JSON in a per-user local application data file. Load reads and
 * deserializes that file, falling back to a fresh default instance when the file is missing,
 * blank, deserializes to null, or throws. Save creates the folder if needed and overwrites the
 * file. Failures in either are logged at info level and swallowed, so callers get defaults rather
 * than an exception.
 */
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.IO;

namespace GarbeRen.Revit
{
    internal class RdoSettings
    {
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private string _LastMasterPath;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private double _OptionGapFt;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private double _FileGapFt;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private string _OptionNameParam;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private string _PrefixParam;

        /// <summary>
        /// The folder may not exist until the first Save creates it.
        /// </summary>
        private static readonly string SettingsPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "GarbeRen", "GarbeRen for Revit", "RdoSettings.json");

        /// <summary>
        /// Default values are 10 ft between options and 300 ft between files, with no path or
        /// parameter names. Json.NET runs this constructor before applying file values, so
        /// properties absent from the JSON keep these defaults.
        /// </summary>
        public RdoSettings()
        {
            LastMasterPath = null;
            OptionGapFt = 10d;
            FileGapFt = 300d;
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
                    var json = File.ReadAllText(SettingsPath);
                    if (!string.IsNullOrWhiteSpace(json))
                    {
                        // A file containing only the JSON literal null yields null here and falls
                        // through to a new default instance.
                        var obj = JsonConvert.DeserializeObject<RdoSettings>(json);
                        if (obj != null)
                            return obj;
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{nameof(RdoSettings)}.{nameof(Load)}: failed - {ex.Message}");
                ProjectData.ClearProjectError();
            }
            return new RdoSettings();
        }

        internal void Save()
        {
            Logger.LogDebug($"{nameof(RdoSettings)}.{nameof(Save)}");
            try
            {
                // Needed on first save; it does nothing when the folder already exists.
                Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath));
                // Only the public properties are written; the private backing fields are not
                // serialized separately.
                var json = JsonConvert.SerializeObject(this, Formatting.Indented);
                File.WriteAllText(SettingsPath, json);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"{nameof(RdoSettings)}.{nameof(Save)}: failed - {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }
    }
}
