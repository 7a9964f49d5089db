/*
 * Creates, reads and saves the project's XML settings file with LINQ to XML. The constructor
 * stores two default numbers, which CreateNewFileIfDontExist writes as root attributes of a new
 * file. Saves pass through the SaveXdoc overloads. The two-argument form asks for a backup; the
 * three-argument form reads a disable flag from the document when the file is garberen.xml; the
 * four-argument form keeps up to ten copies in a backup subfolder and then writes. GetXdoc
 * rethrows load failures with the path added, while GetRootAttribute and ValRootElem turn failures
 * into "" or false.
 */
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Helpers;

public class GarbeRenXmlService : IGarbeRenXmlService
{
    /// <summary>
    /// These fields are nullable, but the only constructor sets both of them.
    /// </summary>
    private double? CenterLabelMaxObjectExtents;
    private double? GroupLabelsMaxObjectDistance;

    public void CreateNewFileIfDontExist(string filePath)
    {
        // Validate that required default values are set
        if (!CenterLabelMaxObjectExtents.HasValue || !GroupLabelsMaxObjectDistance.HasValue)
        {
            throw new InvalidOperationException(
                "CenterLabelMaxObjectExtents is not set. Please provide a value before creating a new file.");
        }

        // Check the file path exists
        if (File.Exists(filePath))
        {
            // An existing file is left as it is; the defaults are not merged into it.
            return;
        }

        try
        {
            // create the xml document and params
            XDocument xdoc = new(new XDeclaration("1.0", null, null));
            xdoc.Add(new XElement("GarbeRen"));
            // The two arrays are paired by index and the loop bound 2 matches their length, so a
            // new setting needs an entry in both arrays and a larger bound.
            string[] settingsName = { "IsRotatedPlan", "CenterLabelMaxObjectExtents", "GroupLabelsMaxObjectDistance" };
            string[] settingsValue = { "False", CenterLabelMaxObjectExtents.ToString()!, GroupLabelsMaxObjectDistance.ToString()! };
            for (int xn = 0; xn <= 2; xn++)
            {
                xdoc.Root!.Add(new XAttribute(settingsName[xn], settingsValue[xn]));
            }
            xdoc.Root!.Add(new XElement("SolveRoutines"));
            xdoc.Root!.Add(new XElement("OptGroups"));
            xdoc.Root!.Add(new XElement("OptSets"));
            xdoc.Root!.Add(new XElement("UserSelections"));

            // save the new file
            SaveXdoc(xdoc, filePath, false);
        }
        catch (Exception)
        {
            throw;
        }
    }

    /// <summary>
    /// Any failure returns "": a missing file, malformed XML, or an absent attribute, which
    /// surfaces as a null dereference. Callers therefore can't tell a missing attribute from an
    /// empty one.
    /// </summary>
    public string GetRootAttribute(string filePath, string attrName)
    {
        try
        {
            XDocument xdoc = XDocument.Load(filePath);
            return xdoc.Root!.Attribute(attrName)!.Value;
        }
        catch (Exception)
        {
            return "";
        }
    }

    /// <summary>
    /// Rethrows each load failure as the same exception type, with the path in the message and the
    /// original as the inner exception. FileNotFoundException is caught first because it derives
    /// from IOException. Exceptions of other types pass through unchanged.
    /// </summary>
    public XDocument GetXdoc(string filePath)
    {
        try
        {
            return XDocument.Load(filePath);
        }
        catch (FileNotFoundException fnfEx)
        {
            throw new FileNotFoundException($"GarbeRen XML file not found: {filePath}", filePath, fnfEx);
        }
        catch (IOException ioEx)
        {
            throw new IOException($"Unable to read GarbeRen XML file: {filePath}. The file may be locked or inaccessible.", ioEx);
        }
        catch (UnauthorizedAccessException accessEx)
        {
            throw new UnauthorizedAccessException($"Access denied to GarbeRen XML file: {filePath}", accessEx);
        }
        catch (System.Xml.XmlException xmlEx)
        {
            throw new System.Xml.XmlException($"Invalid XML in GarbeRen file: {filePath}. The file may be corrupted.", xmlEx);
        }
    }

    /// <summary>
    /// Backs up only when backUp is true and userDisableBackup is false; the final write runs in
    /// both cases.
    /// </summary>
    public void SaveXdoc(XDocument xdoc, string filePath, bool backUp, bool userDisableBackup = false)
    {
        if (backUp && !userDisableBackup)
        {
            // Get the file information
            FileInfo fi = new(filePath);
            DirectoryInfo di = new(Path.Combine(fi.DirectoryName!, "backup"));

            // test for backup folder existence and create if necessary
            if (!di.Exists)
                di.Create();

            // save a copy of the existing document with a date-time stamp
            try
            {
                // The millisecond stamp keeps names unique, e.g.
                // "garberen-3-07-2024--14-05-09-123.xml". A name clash still makes File.Copy throw,
                // and the catch below swallows it.
                FileInfo fiback = new(Path.Combine((di.FullName), $"{Path.GetFileNameWithoutExtension(filePath)}-{DateTime.Now:M-dd-yyyy--HH-mm-ss-fff}.xml"));
                // On the first save of a new file there is nothing to copy, so this throws and the
                // save goes on without a backup.
                File.Copy(filePath, fiback.FullName);
            }
            catch (Exception)
            {
                // Backup failed, continue with save operation anyway
                // Could indicate permission issues or disk space issues
                // The save operation will continue, but backup is lost
            }

            // test for 10 or fewer backup xml files to remove the oldest files
            List<FileInfo> backups = [.. di.GetFiles()];
            // Deletes the oldest files by creation time until the tally reaches 10. With 13 files:
            // delete, 12; delete, 11; delete, 10; stop. The tally drops even when a delete fails,
            // so locked files can leave more than 10.
            if (backups.Count > 10)
            {
                IOrderedEnumerable<FileInfo> backup = backups.OrderBy(fi => fi.CreationTime);
                int backupCount = backups.Count;

                foreach (FileInfo fil in backup)
                {
                    try
                    {
                        fil.Delete();
                    }
                    catch (Exception)
                    {
                        // Individual file deletion failed, but continue with other files
                        // This handles cases where files are locked by other processes
                    }

                    backupCount--;
                    if (backupCount <= 10)
                        break;
                }
            }
        }

        // save the document
        try
        {
            // Only IO and access errors are wrapped with the path; other exceptions from Save
            // propagate as they are.
            xdoc.Save(filePath);
        }
        catch (IOException ioEx)
        {
            throw new IOException($"Unable to save GarbeRen XML file: {filePath}. The file may be locked or inaccessible.", ioEx);
        }
        catch (UnauthorizedAccessException accessEx)
        {
            throw new UnauthorizedAccessException($"Access denied when saving GarbeRen XML file: {filePath}", accessEx);
        }
    }

    /// <summary>
    /// Tells whether the root has a direct child with that name, compared without a namespace. With
    /// create set, a missing child is added and the file is saved without a backup before returning
    /// true. Any exception, including one from that save, gives false, so false can mean either
    /// absent or unreadable.
    /// </summary>
    public bool ValRootElem(string filePath, string rootElemName, bool create = false)
    {
        try
        {
            XDocument xdoc = XDocument.Load(filePath);
            IEnumerable<XElement> elems = xdoc.Root!.Elements().Where(xElem => xElem.Name == rootElemName);
            if(!elems.Any())
            {
                if (create)
                {
                    XElement xelem = new(rootElemName);
                    xdoc.Root.Add(xelem);
                    SaveXdoc(xdoc, filePath, false);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return true;
        }
        catch(Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// Same test on a loaded document without touching disk; a document with no root gives false.
    /// </summary>
    public bool ValRootElem(XDocument xdoc, string rootElemName)
    {
        try
        {
            IEnumerable<XElement> elems = xdoc.Root!.Elements().Where(xElem => xElem.Name == rootElemName);
            if (!elems.Any())
            {
                return false;
            }
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public void SaveXdoc(XDocument xdoc, string filePath)
    {
        SaveXdoc(xdoc, filePath, true);
    }

    public void SaveXdoc(XDocument xdoc, string filePath, bool backUp)
    {
        bool userDisableBackup = false;
        var fileName = Path.GetFileName(filePath);

        // Only a file named garberen.xml, in any letter case, can switch off its own backups,
        // through the DisableBackupGarberenXML attribute on AutodeskDocs. A missing element or
        // attribute leaves the flag false.
        if (string.Equals(fileName, "garberen.xml", StringComparison.OrdinalIgnoreCase))
        {
            var autodeskDocsElement = xdoc?.Root?.Element("AutodeskDocs");
            var disableBackupAttr = autodeskDocsElement?.Attribute("DisableBackupGarberenXML");

            if (disableBackupAttr != null)
            {
                // TryParse accepts "true" or "True" in any case. A value such as "yes" fails and
                // sets the flag to false, so the backup still runs.
                bool.TryParse(disableBackupAttr.Value, out userDisableBackup);
            }
        }

        SaveXdoc(xdoc, filePath, backUp, userDisableBackup);
    }

    /// <summary>
    /// Loads through GetXdoc, so a missing or bad file throws rather than falling back to a
    /// default. The attribute is overwritten if present and added if not, and the save goes through
    /// the overload that requests a backup.
    /// </summary>
    public void SaveRootAttribute(string filePath, string attrName, string attrValue)
    {
        XDocument xdoc = GetXdoc(filePath);
        IEnumerable<XAttribute> attrNames = xdoc.Root!.Attributes(attrName);
        if (attrNames != null && attrNames.Any())
        {
            xdoc.Root.Attribute(attrName)!.SetValue(attrValue);
        }
        else
        {
            xdoc.Root.Add(new XAttribute(attrName, attrValue));
        }
        SaveXdoc(xdoc, filePath);
    }

    public GarbeRenXmlService(double defaultCenterLabelMaxObjectExtents, double defaultGroupLabelsMaxObjectDistance)
    {
        CenterLabelMaxObjectExtents = defaultCenterLabelMaxObjectExtents;
        GroupLabelsMaxObjectDistance = defaultGroupLabelsMaxObjectDistance;
    }
}
