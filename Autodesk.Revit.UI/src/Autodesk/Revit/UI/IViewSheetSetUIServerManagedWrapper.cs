/*
 * Forwards ShowDialog calls from the proxy layer to a managed IViewSheetSetUIServer kept in the
 * IExternalServerManagedWrapper base, converting the document and data arguments through Module1
 * first.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExternalService;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class IViewSheetSetUIServerManagedWrapper : IExternalServerManagedWrapper, IViewSheetSetUIServerBase
{
    internal IViewSheetSetUIServerManagedWrapper(IViewSheetSetUIServer managedInstance)
        : base(managedInstance)
    {
    }

    public virtual bool ShowDialog(DocumentProxy document, ViewSheetSetUIDataProxy data)
    {
        ViewSheetSetUIData data2 = null;
        bool result = default(bool);
        Document document2 = null;
        // Each argument is converted into a local that starts as null and is passed by ref; the
        // server's bool result is returned unchanged.
        Module1.ConvertDocumentToPublicCore(document, ref document2);
        data2 = null;
        Module1.ViewSheetSetUIDataToPublic(data, ref data2);
        result = getManagedIViewSheetSetUIServer().ShowDialog(document2, data2);
        GC.KeepAlive(this);
        return result;
    }

    internal IViewSheetSetUIServer getManagedIViewSheetSetUIServer()
    {
        // Yields null when the stored instance is of another type, and ShowDialog above would then
        // throw.
        return m_managedInstance as IViewSheetSetUIServer;
    }
}
