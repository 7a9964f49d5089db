/*
 * Wraps a native container of external applications as a managed collection that can be cleared
 * and walked in either direction. Enumeration goes through forward or reverse iterator objects,
 * which reach the native storage through container(). Clear removes all items from that storage
 * unless the collection is marked read-only, in which case it throws instead.
 */
#nullable enable
using System;
using System.Collections;

namespace Autodesk.Revit.UI
{
  public partial class ExternalApplicationArray : DB.APIObject, IEnumerable
  {
    private unsafe NativeContainer* m_pContainer;
    private bool m_isReadOnly;

    private void ReleaseManaged()
    {
    }

    public virtual unsafe void Clear()
    {
      if (IsReadOnly)
        throw new Autodesk.Revit.Exceptions.InvalidOperationException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Externals\\APIExternalApplicationArray.cpp", 25, "Autodesk::Revit::UI::ExternalApplicationArray::Clear"), "Collection is read-only");
      Util.Util_RemoveAll(this.container());
      GC.KeepAlive((object) this);
    }

    public virtual ExternalApplicationArrayIterator ForwardIterator() => (ExternalApplicationArrayIterator) new ExternalApplicationArrayIteratorForward(this);

    public virtual ExternalApplicationArrayIterator ReverseIterator()
    {
      return (ExternalApplicationArrayIterator) new ExternalApplicationArrayIteratorReverse(this);
    }

    /// <summary>
    /// Because GetEnumerator returns the forward iterator, a foreach loop always visits items in
    /// forward order.
    /// </summary>
    public virtual IEnumerator GetEnumerator() => (IEnumerator) this.ForwardIterator();

    internal unsafe NativeContainer* container() => this.m_pContainer;

    /// <summary>
    /// The try/finally makes the base dispose run with true even if releasing managed state throws.
    /// The early return keeps the disposing path from also reaching the false call.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        try
        {
          this.ReleaseManaged();
          return;
        }
        finally
        {
          base.Dispose(true);
        }
      }
      base.Dispose(false);
    }
  }
}
