/*
 * Holds at most one edit session in a static field. SetSession replaces it, ClearSession drops it,
 * GetSession returns it or null, and HasActiveSession reports whether one is set.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.EditLinkedProject.Services
{
    public sealed class EditLinkedProjectSession
    {
        public class SessionInfo
        {
            public string SourceDocumentPath { get; set; }
            public string LinkedDocumentPath { get; set; }
            public string LinkName { get; set; }
            // Type id of the temporary source link created in the linked doc (removed on close).
            public ElementId ReverseLinkTypeId { get; set; }
        }

        /// <summary>
        /// Static, so a view model created later can read what an earlier caller stored here.
        /// </summary>
        private static SessionInfo? _session = null;

        public static SessionInfo? GetSession()
        {
            return _session;
        }

        public static void SetSession(SessionInfo session)
        {
            _session = session;
        }

        public static void ClearSession()
        {
            _session = null;
        }

        public static bool HasActiveSession()
        {
            return _session != null;
        }
    }
}
