/*
 * A mutable value type holding the result of one file copy: source path, destination path, a
 * success flag and an error message, each stored as a plain property with no checks.
 */
using System.Web;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Being a struct, each assignment copies all four fields. A default instance has null strings
    /// and Success set to false.
    /// </summary>
    public struct FileCopyResult
    {
        private string _SourcePath;
        private string _DestinationPath;
        private bool _Success;
        private string _ErrorMessage;

        public string SourcePath
        {
            get
            {
                return _SourcePath;
            }
            set
            {
                _SourcePath = value;
            }
        }

        public string DestinationPath
        {
            get
            {
                return _DestinationPath;
            }
            set
            {
                _DestinationPath = value;
            }
        }

        public bool Success
        {
            get
            {
                return _Success;
            }
            set
            {
                _Success = value;
            }
        }

        public string ErrorMessage
        {
            get
            {
                return _ErrorMessage;
            }
            set
            {
                _ErrorMessage = value;
            }
        }
    }

}
