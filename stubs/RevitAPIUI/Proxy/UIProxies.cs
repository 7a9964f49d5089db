// Stand-in for the Revit host's internal proxy objects (Autodesk.Revit.Proxy.*) that 010's public UI
// wrappers hold: the ones whose data the add-in reads through those wrappers (item names, view ids,
// dialog ids and results, pane ids, event payloads). In Revit they wrap native objects; here they
// just hold the values.
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace Autodesk.Revit.Proxy
{
    /// <summary>Base of the proxies: valid until disposed.</summary>
    internal class ProxyObject : IDisposable
    {
        public bool IsValidObject { get; set; } = true;
        public void Dispose() { IsValidObject = false; }
    }

    /// <summary>The type behind the conversion-tag aliases of 010's Module1.TaggedConverterWrappers.</summary>
    internal class _null_type { }
}

namespace Autodesk.Revit.Proxy.Tags
{
    // Conversion tags: 010's converters take one as a last parameter only to pick an overload.
    internal class _api_publictype_tag_commontype : _null_type { }
    internal class _api_publictype_tag_interface : _null_type { }
    internal class _api_publictype_tag_abstract : _null_type { }
    internal class _api_publictype_tag_implicit : _null_type { }
    internal class _api_publictype_tag_enum : _null_type { }
    internal class _api_publictype_tag_list : _null_type { }
    internal class _api_publictype_tag_ilist : _null_type { }
    internal class _api_publictype_tag_iset : _null_type { }
    internal class _api_publictype_tag_icollection : _null_type { }
    internal class _api_publictype_tag_dictionary : _null_type { }
    internal class _api_publictype_tag_idictionary : _null_type { }
    internal struct _api_proxytype_tag_astring { }
    internal struct _api_proxytype_tag_elementid { }
    internal struct _api_proxytype_tag_enum { }
    internal struct _api_proxytype_tag_guid { }
    internal struct _api_proxytype_tag_guidvalue { }
    internal struct _api_proxytype_tag_owner { }
    internal struct _api_proxytype_tag_refclass { }
    internal struct _api_proxytype_tag_set { }
}

namespace Autodesk.Revit.Proxy.UI
{
    internal class ItemDataProxy : ProxyObject
    {
        public ItemDataProxy(string name) { Name = name ?? ""; }
        public string Name { get; }
    }

    internal class UIViewProxy : ProxyObject
    {
        public ElementId ViewId { get; set; } = ElementId.InvalidElementId;
        public Document Document { get; set; }
        public void Close() { IsValidObject = false; }
    }

    internal class UIApplicationProxy : ProxyObject
    {
        /// <summary>The public handler of the event being raised, or null.</summary>
        public object getCurrentPublicEventHandler() => CurrentPublicEventHandler;
        public object CurrentPublicEventHandler { get; set; }
    }

    internal class DockablePaneIdProxy : ProxyObject, Autodesk.Revit.DB.IGuidEnumProxy
    {
        public DockablePaneIdProxy(Guid guid) { Guid = guid; }
        public DockablePaneIdProxy(string guidString) { Guid = new Guid(guidString); }
        public Guid Guid { get; }
    }
}

namespace Autodesk.Revit.Proxy.UI.Events
{
    internal class EventArgsProxy : Autodesk.Revit.Proxy.ProxyObject { }

    internal class IdlingEventArgsProxy : EventArgsProxy { }

    internal class DialogBoxShowingEventArgsProxy : EventArgsProxy
    {
        public string DialogId { get; set; } = "";
        public string Message { get; set; } = "";
        /// <summary>The result a handler chose; 0 while none has.</summary>
        public int Result { get; set; }
    }

    internal class TaskDialogShowingEventArgsProxy : DialogBoxShowingEventArgsProxy { }
    internal class MessageBoxShowingEventArgsProxy : DialogBoxShowingEventArgsProxy { }

    internal class ViewActivatedEventArgsProxy : EventArgsProxy
    {
        public Document Document { get; set; }
        public View CurrentActiveView { get; set; }
        public View PreviousActiveView { get; set; }
    }

    internal class DockableFrameVisibilityChangedEventArgsProxy : EventArgsProxy
    {
        public DockablePaneId PaneId { get; set; }
        public bool DockableFrameShown { get; set; }
    }
}
