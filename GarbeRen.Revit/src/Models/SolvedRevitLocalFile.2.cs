/*
 * Solved Revit file backed by a file on disk, which takes its display name from that file.
 */
using GarbeRen.Common;
using System.IO;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SolvedRevitLocalFile : SolvedRevitFile
    {
        public static DependencyProperty FileInfoProperty = DependencyProperty.Register("FileInfo", typeof(FileInfo), typeof(SolvedRevitLocalFile));


        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitLocalFile));
        

        public FileInfo FileInfo
        {
            get
            {
                return (FileInfo)GetValue(FileInfoProperty);
            }
            set
            {
                SetValue(FileInfoProperty, value);
                // FileInfo.Name is the file name with extension and no folder, so a file at
                // "Projects/Tower.rvt" shows as "Tower.rvt".
                SetValue(NameProperty, value.Name);
            }
        }
        public override string Name
        {
            get
            {
                return (string)GetValue(NameProperty);
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }
        /// <summary>
        /// Name is only filled through the FileInfo setter, so constructing with a file is what
        /// gives the node its label.
        /// </summary>
        public SolvedRevitLocalFile(FileInfo _fi)
        {
            FileInfo = _fi;
        }
    }
}
