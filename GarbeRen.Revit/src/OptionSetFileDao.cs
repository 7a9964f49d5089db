/*
 * Renames a file from one option set code to another and returns true. For an XML export whose
 * root is ExportedView or SolvedProject, it first rewrites the code inside that root's file-name
 * attribute and saves. It then moves the file to a name with the code replaced. A file that no
 * longer exists is skipped without error.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System.IO;

using System.Xml.Linq;

namespace GarbeRen.Revit
{
    public class OptionSetFileDao : IOptionSetFile
    {
        public OptionSetFileDao()
        {
        }

        public bool UpdateOptionSetFile(FileInfo fi, OptSetDto oldOptSetDto, OptSetDto newOptSetDto)
        {
            Logger.LogDebug($"{nameof(OptionSetFileDao)}.{nameof(UpdateOptionSetFile)}");
            // A missing file counts as success, so no load or move is tried on it.
            if (!System.IO.File.Exists(fi.FullName)) return true;
            // ToLower makes the extension check case-insensitive, so ".XML" files are edited too.
            if (fi.Extension.ToLower() == ".xml")
            {
                try
                {
                    XDocument doc = XDocument.Load(fi.FullName);
                    XElement root = doc.Root;
                    if (root.Name == "ExportedView")
                    {
                        // Replace swaps every occurrence, so old code "A1" in "A1_Plan_A1" gives
                        // "B1_Plan_B1" for new code "B1". A missing attribute throws here.
                        root.Attribute("DrawingFileName").Value = root.Attribute("DrawingFileName").Value.Replace(oldOptSetDto.Code, newOptSetDto.Code);
                        doc.Save(fi.FullName);
                    }
                    else if (root.Name == "SolvedProject")
                    {
                        root.Attribute("RevitFileName").Value = root.Attribute("RevitFileName").Value.Replace(oldOptSetDto.Code, newOptSetDto.Code);
                        doc.Save(fi.FullName);
                    }
                }
                catch (Exception e)
                {
                    // Load or edit failures are only logged, so the move below still renames the
                    // file even when its contents kept the old code.
                    Logger.LogWarning(e);
                }
            }

            // Only the file name is rewritten, not the directory, and the new path is joined with
            // a backslash.
            System.IO.File.Move(fi.FullName, $"{fi.DirectoryName}\\{fi.Name.Replace(oldOptSetDto.Code, newOptSetDto.Code)}");

            return true;
        }
    }
}
