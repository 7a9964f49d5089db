using Microsoft.VisualBasic.CompilerServices;

using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit;

/// <summary>
/// Renames option set files from an old code to a new one and updates the file name stored inside
/// exported XML.
/// </summary>
public class OptionSetFileDao : IOptionSetFile
{
    public OptionSetFileDao() { }

    /// <summary>
    /// This Code is reading and replacing the new code with old code in the all the OptionSet Files.
    /// </summary>
    /// <param name="fi"></param>
    /// <param name="oldOptSetDto"></param>
    /// <param name="newOptSetDto"></param>
    /// <returns></returns>
    public bool UpdateOptionSetFile(FileInfo fi, OptSetDto oldOptSetDto, OptSetDto newOptSetDto)
    {
        // A missing file counts as success, so a batch rename can run over files already moved.
        Logger.LogDebug($"{nameof(OptionSetFileDao)}.{nameof(OptionSetFileDao.UpdateOptionSetFile)}");
        // If the old file name doesn't exist just exit function.
        if (!File.Exists(fi.FullName))
            return true;

        // If the file type is .xml, read the file and replace the file name inside the xml file too.
        if (string.CompareOrdinal(fi.Extension.ToLower(), ".xml") == 0)
        {
            // XML problems are logged and skipped; the file is still renamed afterwards.
            try
            {
                var xml = System.Xml.Linq.XDocument.Load(fi.FullName);
                var node = xml.Root;
                // Only ExportedView and SolvedProject roots hold a name to update; other XML is
                // left unchanged.
                if (node.Name == "ExportedView")
                {
                    // Every occurrence of the old code is replaced, e.g. code A1 turns "A1_A1.rvt"
                    // into "B2_B2.rvt" for new code B2.
                    node.Attribute("DrawingFileName").Value =
                        node.Attribute("DrawingFileName").Value.Replace(oldOptSetDto.Code, newOptSetDto.Code);
                    xml.Save(fi.FullName);
                }
                else if (node.Name == "SolvedProject")
                {
                    node.Attribute("RevitFileName").Value =
                        node.Attribute("RevitFileName").Value.Replace(oldOptSetDto.Code, newOptSetDto.Code);
                    xml.Save(fi.FullName);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex1 = ex;
                // Do nothing except continue.
                Logger.LogWarning(ex1);
                ProjectData.ClearProjectError();
            }
        }

        // Move the files into the new file name.
        File.Move(fi.FullName, fi.DirectoryName + "\\" + fi.Name.Replace(oldOptSetDto.Code, newOptSetDto.Code));
        // Always true; failures of File.Move surface as exceptions, not as false.
        return true;
    }
}
