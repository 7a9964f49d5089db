/*
 * Lets proxy-side callers reach a managed ISiteLinkerUIServer through ISiteLinkerUIServerBase,
 * with the instance kept by the IExternalServerManagedWrapper base. Each method fetches the server
 * with getManagedISiteLinkerUIServer, converts proxy arguments through Module1 and forwards the
 * call.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class ISiteLinkerUIServerManagedWrapper : IExternalServerManagedWrapper, ISiteLinkerUIServerBase
{
    internal ISiteLinkerUIServerManagedWrapper(ISiteLinkerUIServer managedInstance)
        : base(managedInstance)
    {
    }

    public virtual Guid GetDBServerId()
    {
        Guid result = getManagedISiteLinkerUIServer().GetDBServerId();
        Guid result2 = default(Guid);
        // Guid is a struct, so the caller gets a copy of the server's value.
        result2 = result;
        GC.KeepAlive(this);
        return result2;
    }

    public virtual bool ShowLinkDlg(DocumentProxy document, bool popSignin, SiteLinkerUIDataProxy data)
    {
        SiteLinkerUIData data2 = null;
        bool result = default(bool);
        Document document2 = null;
        // Document and data are each converted into a local that starts as null; popSignin is
        // passed through unchanged.
        Module1.ConvertDocumentToPublicCore(document, ref document2);
        data2 = null;
        Module1.SiteLinkerUIDataToPublic(data, ref data2);
        result = getManagedISiteLinkerUIServer().ShowLinkDlg(document2, popSignin, data2);
        GC.KeepAlive(this);
        return result;
    }

    internal ISiteLinkerUIServer getManagedISiteLinkerUIServer()
    {
        // The constructor hands the base an ISiteLinkerUIServer, and the as cast gives null if the
        // stored instance is of any other type, which would make the calls above throw.
        return m_managedInstance as ISiteLinkerUIServer;
    }
}
