/*
 * Holds at most one edit session per process in a static field that the service and the view model
 * share. BeginSession sets it, later steps read it, and ending or failing steps clear it.
 * SetSession replaces any earlier session and keeps the reference it is given.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.EditLinkedProject.Services;

public sealed class EditLinkedProjectSession
{
    public class SessionInfo
    {
        public string? SourceDocumentPath { get; set; }
        public string? LinkedDocumentPath { get; set; }
        public string? LinkName { get; set; }
        public ElementId? ReverseLinkTypeId { get; set; }
    }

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
