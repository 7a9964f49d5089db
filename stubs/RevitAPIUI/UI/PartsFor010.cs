// Stand-in for the halves of 010's partial classes that its files lack: the external-application
// array iterators (which in Revit walk a native container; there is none here, so they are empty),
// the context-menu and parameter-button proxies (which in Revit call into the host) and the view
// preview host window. Plain members returning defaults.
using System;
using System.Runtime.InteropServices;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public abstract partial class ExternalApplicationArrayIterator
    {
        private protected ExternalApplicationArrayIterator(ExternalApplicationArray container) { m_pContainer = container; }

        public virtual bool MoveNext()
        {
            if (!hasIterator()) newIterator();
            return incrementIterator();
        }
    }

    internal partial class ExternalApplicationArrayIteratorForward
    {
        private protected override unsafe bool hasIterator() => m_pIterator != null;
        private protected override void newIterator() { }
        private protected override bool incrementIterator() => false;
        private protected override IExternalApplication fromIterator() => null;
    }

    internal partial class ExternalApplicationArrayIteratorReverse
    {
        private protected override unsafe bool hasIterator() => m_pIterator != null;
        private protected override void newIterator() { }
        private protected override bool incrementIterator() => false;
        private protected override IExternalApplication fromIterator() => null;
    }

    internal partial class IContextMenuCreatorProxy
    {
        public void BuildContextMenu(ContextMenu menu) { }
    }

    internal partial class IParamDefExternalButtonUIProviderProxy
    {
        public bool OnClickedButton(Document document, ElementId elementId, ElementId parameterId) => false;
        public UpdaterId GetProviderId() => null;
        public string GetProviderName() => "";
    }

    partial class PreviewHwndHost
    {
        protected override HandleRef BuildWindowCore(HandleRef hwndParent) => new HandleRef(this, m_hwndHost);
    }
}
