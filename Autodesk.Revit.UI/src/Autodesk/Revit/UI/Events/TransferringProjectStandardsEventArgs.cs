/*
 * Arguments for the transferring step derive from the pre-document base, which receives the proxy
 * after it is cast to this type.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class TransferringProjectStandardsEventArgs : RevitAPIPreDocEventArgs
{
  internal TransferringProjectStandardsEventArgs(object proxy)
    : base(proxy as TransferringProjectStandardsEventArgsProxy)
  {
  }

  internal TransferringProjectStandardsEventArgsProxy getProxyAsTransferringProjectStandardsEventArgsProxy()
  {
    return getProxy() as TransferringProjectStandardsEventArgsProxy;
  }
}
