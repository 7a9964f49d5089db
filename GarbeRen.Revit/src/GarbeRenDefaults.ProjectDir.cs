namespace GarbeRen.Revit
{
    public static partial class GarbeRenDefaults
    {
        /// <summary>
        /// The project folder of a garberen.xml path: the form of GetProjectDir(Document) for callers
        /// that hold the settings file rather than the document.
        /// </summary>
        public static DirectoryInfo GetProjectDir(string garbeRenXML)
        {
            return new FileInfo(garbeRenXML).Directory;
        }
    }
}
