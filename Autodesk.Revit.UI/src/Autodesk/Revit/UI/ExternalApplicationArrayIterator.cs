/*
 * Supplies the shared enumerator logic over an external-application array and leaves creating,
 * advancing, reading and deleting the native iterator to subclasses through abstract hooks.
 * Current reads an item only while a native iterator exists and otherwise throws
 * InvalidOperationException. Each iterator holds a reference to its array and reaches the native
 * storage through that array.
 */
#nullable enable
using System;
using System.Collections;

namespace Autodesk.Revit.UI
{
  public abstract partial class ExternalApplicationArrayIterator : DB.APIObject, IEnumerator
  {
    private ExternalApplicationArray m_pContainer;

    private protected abstract bool hasIterator();

    private protected abstract void newIterator();

    private protected abstract void deleteIterator();

    private protected abstract bool incrementIterator();

    private protected abstract IExternalApplication fromIterator();

    private void ReleaseManaged()
    {
    }

    public virtual object Current
    {
      get
      {
        // With an iterator present, Current converts the native position into an
        // IExternalApplication. Without one, it falls through to the throw below.
        if (this.hasIterator())
          return (object) this.fromIterator();
        throw new Autodesk.Revit.Exceptions.InvalidOperationException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Externals\\APIExternalApplicationArray.cpp", 25, "Autodesk::Revit::UI::ExternalApplicationArrayIterator::Current::get"), string.Empty);
      }
    }

    public virtual void Reset()
    {
      // Reset only deletes the native iterator and leaves none in place. A second Reset returns
      // here and does nothing.
      if (!this.hasIterator())
        return;
      this.deleteIterator();
    }

    private protected unsafe NativeContainer* container()
    {
      NativeContainer* container = this.m_pContainer.container();
      // Keeps this iterator, and with it the array reference, alive until the native container
      // pointer has been read.
      GC.KeepAlive((object) this);
      return container;
    }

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
