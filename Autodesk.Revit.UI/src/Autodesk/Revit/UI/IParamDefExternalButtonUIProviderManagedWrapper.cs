/*
 * Adapts a managed IParamDefExternalButtonUIProvider to the proxy-side
 * IParamDefExternalButtonUIProviderBase interface. Each proxy-facing method converts its proxy
 * arguments to public types through Module1 and calls the instance held in m_managedInstance. It
 * then hands the result back, turning an UpdaterId into its proxy form.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
namespace Autodesk.Revit.UI;

internal class IParamDefExternalButtonUIProviderManagedWrapper : IParamDefExternalButtonUIProviderBase
{
    protected IParamDefExternalButtonUIProvider m_managedInstance;

    internal IParamDefExternalButtonUIProviderManagedWrapper(IParamDefExternalButtonUIProvider managedInstance)
    {
        m_managedInstance = managedInstance;
    }

    public virtual bool OnClickedButton(DocumentProxy aDoc, ElementIdProxy elemId, ElementIdProxy paramId)
    {
        ElementId paramId2 = null;
        ElementId elemId2 = null;
        paramId2 = null;
        Document aDoc2 = null;
        // The document and both ids start as null and are passed by ref to the Module1
        // conversions, so the provider receives whatever those calls leave there, null included.
        Module1.ConvertDocumentToPublicCore(aDoc, ref aDoc2);
        Module1.ElementIdToPublic(elemId, ref elemId2);
        Module1.ElementIdToPublic(paramId, ref paramId2);
        bool result = m_managedInstance.OnClickedButton(aDoc2, elemId2, paramId2);
        // Keeps this wrapper reachable until the managed call has returned, so it cannot be
        // collected while the call is in progress.
        GC.KeepAlive(this);
        return result;
    }

    public virtual UpdaterIdProxy GetProviderId()
    {
        UpdaterId providerId = m_managedInstance.GetProviderId();
        // A null UpdaterId from the provider is returned as a null proxy instead of calling
        // getProxy on null.
        UpdaterIdProxy result = (providerId is null) ? null : providerId.getProxy();
        GC.KeepAlive(this);
        return result;
    }

    public virtual string GetProviderName()
    {
        string providerName = m_managedInstance.GetProviderName();
        GC.KeepAlive(this);
        return providerName;
    }

    internal IParamDefExternalButtonUIProvider getManagedIParamDefExternalButtonUIProvider()
    {
        return m_managedInstance;
    }
}
