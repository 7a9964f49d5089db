/*
 * Reverse-order counterpart of the forward iterator, owning a single native reverse iterator
 * pointer that starts null. Deletion frees the pointer and resets it to null, so deleting again
 * does nothing.
 */
#nullable enable

namespace Autodesk.Revit.UI
{
  internal partial class ExternalApplicationArrayIteratorReverse : ExternalApplicationArrayIterator
  {
    private unsafe std.NativeReverseIterator* m_pIterator;

    internal unsafe ExternalApplicationArrayIteratorReverse(ExternalApplicationArray pContainer)
      : base(pContainer)
    {
      // While the pointer is null, hasIterator-guarded calls such as deleteIterator return early.
      this.m_pIterator = (std.NativeReverseIterator*) null;
    }

    private void ReleaseManaged()
    {
    }

    private protected override unsafe void deleteIterator()
    {
      if (!this.hasIterator())
        return;
      // Freeing before nulling the field lets any later deleteIterator or Reset detect that
      // nothing is left to release.
      NativeMethods.Delete((void*) this.m_pIterator, 8UL);
      this.m_pIterator = (std.NativeReverseIterator*) null;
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
