using System;
using System.Runtime.InteropServices;
using Autodesk.Revit.Proxy.UI;

namespace Autodesk.Revit.UI
{

    /// <summary>
    /// Owns m_proxy, either wrapped from an existing object or created by GlobalFunctions, and
    /// disposes it at most through Dispose(true).
    /// </summary>
    internal class ContextMenuManager : IDisposable
    {
        internal ContextMenuManagerProxy m_proxy;

        #region constructor
        internal ContextMenuManager(Object proxy)
        {
            // A non-null argument of any other type leaves m_proxy null, and IsValidObject then
            // throws a NullReferenceException instead of returning false.
            m_proxy = proxy as ContextMenuManagerProxy;
        }

        

        internal ContextMenuManager()
        {
    m_proxy = GlobalFunctions.CreateContextMenuManagerProxy();

    GC.KeepAlive(this);
  }
#endregion
        #region disposal handler and dispose support


        private void ReleaseManaged()
        {
            ReleaseUnmanagedResources(true);
  }

                private void ReleaseUnmanaged()
        {
            ReleaseUnmanagedResources(false);
  }

                



                protected virtual void ReleaseUnmanagedResources([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Only an explicit Dispose releases the proxy. The false path leaves it untouched,
            // because during finalization the proxy may already have been collected.
            if (disposing)
       {
        ContextMenuManagerProxy ContextMenuManagerProxy = m_proxy;
      if(null != ContextMenuManagerProxy)
      {
        ((IDisposable)ContextMenuManagerProxy).Dispose();
      }
    }
    // Keeps this wrapper reachable until the proxy call above has finished, so a finalizer cannot
    // run while native code is still in use.
    GC.KeepAlive(this);
  }


        #endregion
        #region public properties
         

       /// <summary>
       /// Determines whether this object points to a valid object in Revit.
       /// </summary>
       /// <remarks>A UI object obtained from the events/hooks usually has limited lifetime. The object allows access to a Revit UI object within the scope of a C# method (e.g. a on an event handler being invoked). E.g. UI objects passed to event handlers 
       ///	are valid only duration of the event/hook. Once the code flow returns to Revit, the native counterpart of the object is deleted. You should not keep a reference to a UI and access it after the event handler invocation has returned.
       /// You can use IsValidObject to check for validity of the UI object. 
       /// You can access most of get/set properties of UI objects, however, this is not recommended because the state of the UI may change during your add-in interaction with Revit..</remarks>
        public bool IsValidObject
        {
      [return: MarshalAs(UnmanagedType.U1)]
      get
      {
       // Reads validity from the proxy on every call rather than caching it, because the native
       // object can be deleted once control returns to Revit.
       bool result = getProxyAsContextMenuManagerProxy().IsValidObject;

       GC.KeepAlive(this);
       return result;
       
            
      }
    }
        #endregion
        #region internal implementation
        internal ContextMenuManagerProxy getProxy()
        {
            return m_proxy;
        }
        
    internal ContextMenuManagerProxy getProxyAsContextMenuManagerProxy()
    {
      return getProxy();
    }


        #region Dispose pattern 

    /// <summary>
        /// Releases unmanaged and - optionally - managed resources
    /// </summary>
    /// <param name="bDisposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
        {
      if(bDisposing)
      {
        // Dispose managed resources.
        ReleaseManaged();
      }
            else
            {
                    // Release unmanaged resources. If disposing is false, 
                    // only the following code is executed.
                    ReleaseUnmanaged();
        }
    }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        public void Dispose()
        {
             Dispose(true);
             // The proxy has already been released, so finalization would add no work.
             GC.SuppressFinalize(this); 
  GC.KeepAlive(this);
  }
        #endregion
        #endregion
        }
}
