/*
 * Represents a solved Revit file on local disk; assigning its FileInfo also sets Name to the file
 * name with extension but no folder, so a file Tower.rvt in any folder shows as Tower.rvt.
 */
using System.IO;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class SolvedRevitLocalFile : SolvedRevitFile
{
    public static DependencyProperty FileInfoProperty = DependencyProperty.Register("FileInfo", typeof(FileInfo), typeof(SolvedRevitLocalFile));
    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitLocalFile));
    public FileInfo FileInfo
    {
        get { return (FileInfo)GetValue(FileInfoProperty); }
        set
        {
            SetValue(FileInfoProperty, value);
            SetValue(NameProperty, value.Name);
        }
    }
    public override string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    /// <summary>
    /// The base constructor has already set the default flags and an empty view group list; a null
    /// FileInfo throws when the setter reads its Name.
    /// </summary>
    public SolvedRevitLocalFile(FileInfo _fi) => FileInfo = _fi;
}
