// Stand-in for the QLM licence library's QlmLicense, ILicenseInfo, LicenseInfo, ELicenseBinding and
// ELicenseModel (QlmLicenseLib). No licence server is reachable here: every lookup finds no
// licence, every activation is refused, and nothing unlocks a feature.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace QlmLicenseLib
{
    public enum ELicenseBinding
    {
        LB_COMPUTER_NAME = 0,
        LB_LICENSE = 1,
    }

    public enum ELicenseModel
    {
        LM_PERMANENT = 0,
        LM_TRIAL = 1,
        LM_SUBSCRIPTION = 2,
    }

    /// <summary>What the licence server says about one licence.</summary>
    public interface ILicenseInfo
    {
        string Features { get; set; }
        string ComputerKey { get; set; }
        string Company { get; set; }
        string ProductName { get; set; }
        ELicenseModel LicenseModel { get; set; }
    }

    public class LicenseInfo : ILicenseInfo
    {
        public string Features { get; set; } = "";
        public string ComputerKey { get; set; } = "";
        public string Company { get; set; } = "";
        public string ProductName { get; set; } = "";
        public ELicenseModel LicenseModel { get; set; }
    }

    /// <summary>
    /// The licence client. Product facts come from the settings file (.lw.xml) when it exists; keys
    /// are kept in memory only. Server calls answer with a refusal.
    /// </summary>
    public class QlmLicense
    {
        public const string Refusal = "No licence is available: the licence server refused the request.";

        private string storedActivationKey = "";
        private string storedComputerKey = "";

        public int ProductID { get; set; }
        public string ProductName { get; set; } = "";
        public int MajorVersion { get; set; } = 1;
        public int MinorVersion { get; set; }
        public string Version => $"{MajorVersion}.{MinorVersion}";

        /// <summary>Reads ProductID, ProductName, MajorVersion and MinorVersion, as elements or attributes, from the settings file.</summary>
        public void LoadSettings(string settingsFile)
        {
            if (string.IsNullOrEmpty(settingsFile) || !File.Exists(settingsFile)) return;
            var doc = XDocument.Load(settingsFile);
            string Find(string name) =>
                doc.Descendants().Where(e => e.Name.LocalName == name).Select(e => e.Value).FirstOrDefault()
                ?? doc.Descendants().Attributes().Where(a => a.Name.LocalName == name).Select(a => a.Value).FirstOrDefault();
            if (int.TryParse(Find("ProductID"), out var id)) ProductID = id;
            ProductName = Find("ProductName") ?? ProductName;
            if (int.TryParse(Find("MajorVersion"), out var major)) MajorVersion = major;
            if (int.TryParse(Find("MinorVersion"), out var minor)) MinorVersion = minor;
        }

        public void ReadKeys(out string activationKey, out string computerKey)
        {
            activationKey = storedActivationKey;
            computerKey = storedComputerKey;
        }

        public void StoreKeys(string activationKey, string computerKey)
        {
            storedActivationKey = activationKey ?? "";
            storedComputerKey = computerKey ?? "";
        }

        public bool DeleteKeysEx(bool a, bool b, bool c, bool d, out string message)
        {
            storedActivationKey = "";
            storedComputerKey = "";
            message = "";
            return true;
        }

        /// <summary>No licence is ever found: returns a licence info with empty fields, as for a key that is not valid, with an empty data set and the refusal.</summary>
        public ILicenseInfo GetLicenseInfo(string computerKey, string activationKey, bool force, out string dataSet, out string message)
        {
            dataSet = "";
            message = Refusal;
            return new LicenseInfo();
        }

        /// <summary>Feature flags such as "1;0;1" (or "101") as integers, in order.</summary>
        public int[] ConvertFeaturesToArray(string features)
        {
            if (string.IsNullOrEmpty(features)) return new int[0];
            var parts = features.Split(new[] { ';', ',', ':', '|', ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length == 1) parts = parts[0].Select(c => c.ToString()).ToArray();
            return parts.Select(p => int.TryParse(p, out var v) ? v : 0).ToArray();
        }

        public void ActivateLicense(string webServiceUrl, string activationKey, string computerKey, string computerName, string version, string userData, out string response)
        {
            response = new XElement("QuickLicenseManager", new XElement("error", "Activation refused. " + Refusal)).ToString();
        }

        public void ReleaseLicense(string webServiceUrl, string activationKey, string computerKey, out string response)
        {
            response = new XElement("QuickLicenseManager", new XElement("error", Refusal)).ToString();
        }

        /// <summary>Reads an activation response. No server grants a licence here, so it never succeeds: the message is the response's error.</summary>
        public bool ParseResults(string response, ref ILicenseInfo license, out string message)
        {
            message = Refusal;
            if (!string.IsNullOrEmpty(response))
            {
                var error = XElement.Parse(response).Element("error");
                if (error != null) message = error.Value;
            }
            return false;
        }

        /// <summary>No server answers: the latest version is unknown (empty), with no link or notes.</summary>
        public string GetLatestVersion(string webServiceUrl, int productID, int majorVersion, int minorVersion, out string url, out string notes, out string info)
        {
            url = "";
            notes = Refusal;
            info = "";
            return "";
        }
    }
}
