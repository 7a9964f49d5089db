/*
 * Small static helpers that share no state and can be called in any order. One opens a file or
 * program through the operating-system shell. One builds a fixed set of "dyn"-prefixed string
 * settings for a given path. One reads an IsBeta flag from the add-in's own .dll.config file next
 * to the assembly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace GarbeRen.Revit
{
    public sealed class BackwardCompatibleFactory
    {
        public static void ProcessStart(string filename)
        {
            Logger.LogDebug($"{nameof(BackwardCompatibleFactory)}.{nameof(ProcessStart)}");

            // UseShellExecute lets the shell pick the handler, so a document path opens in its
            // associated application, and an executable starts directly.
            var startInfo = new ProcessStartInfo(filename) { UseShellExecute = true };
            Process.Start(startInfo);

            return;
        }

        public static IDictionary<string, string> GetJournalData(string path)
        {
            Logger.LogDebug($"{nameof(BackwardCompatibleFactory)}.{nameof(GetJournalData)}");

            bool forceManualMode = false;
            String fileName = "";

            {
                // The bare block always runs, so every result asks for a forced manual run on the
                // given path.
                forceManualMode = true;
                fileName = path;
            }

            // Booleans are stored in their ToString forms, "True" or "False", so readers must
            // compare or parse those exact strings.
            IDictionary<string, string> dictCommandData = new Dictionary<string, string>
            {
                { "dynShowUI", false.ToString() },
                { "dynAutomation", true.ToString() },
                { "dynPath", fileName },
                { "dynPathExecute", true.ToString() },
                { "dynForceManualRun", forceManualMode.ToString() },
                { "dynModelShutDown", true.ToString() },
                { "dynModelNodesInfo", false.ToString() }
            };
            return dictCommandData;
        }

        public static bool IsBetaApp()
        {
            bool isBetaApp = false;

            var assembly = Assembly.GetExecutingAssembly();
            var path = Path.GetDirectoryName(assembly.Location);

            System.Configuration.ExeConfigurationFileMap configFile = new System.Configuration.ExeConfigurationFileMap();
            // The config file is expected beside the executing assembly and is named after it with
            // ".dll.config" appended; for example, Foo gives Foo.dll.config.
            configFile.ExeConfigFilename = Path.Combine(path, $"{assembly.GetName().Name}.dll.config");

            var configuration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(configFile, System.Configuration.ConfigurationUserLevel.None);

            // The IsBeta entry is read from the applicationSettings/<assembly name>.MySettings
            // section of that file.
            var section = (System.Configuration.ClientSettingsSection)configuration.GetSection($"applicationSettings/{assembly.GetName().Name}.MySettings");

            var isBetaApp2 = section.Settings.Get("IsBeta");

            // TryParse leaves isBetaApp false when the stored text is not "true" or "false"
            // (case-insensitive).
            Boolean.TryParse(isBetaApp2.Value.ValueXml.InnerText, out isBetaApp);

            return isBetaApp;
        }
    }

}
