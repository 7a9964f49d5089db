/*
 * Forward-order iterator over an external-application array that owns one native forward iterator
 * pointer, null until one is created. Deleting frees that pointer and then nulls the field, so a
 * repeated delete is a no-op.
 */
#nullable enable

namespace Autodesk.Revit.UI
{
  internal partial class ExternalApplicationArrayIteratorForward : ExternalApplicationArrayIterator
  {
    private unsafe std70.NativeForwardIterator* m_pIterator;

    internal unsafe ExternalApplicationArrayIteratorForward(ExternalApplicationArray pContainer)
      : base(pContainer)
    {
      // Starting from null means deleteIterator and Reset do nothing until a native iterator has
      // been created.
      this.m_pIterator = (std70.NativeForwardIterator*) null;
    }

    private void ReleaseManaged()
    {
    }

    private protected override unsafe void deleteIterator()
    {
      if (!this.hasIterator())
        return;
      // The field is cleared right after the free, so later calls see no iterator and the block is
      // not freed again.
      NativeMethods.Delete((void*) this.m_pIterator, 8UL);
      this.m_pIterator = (std70.NativeForwardIterator*) null;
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
