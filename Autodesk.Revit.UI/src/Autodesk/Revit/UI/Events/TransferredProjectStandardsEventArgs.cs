/*
 * Arguments for transferred project standards hold a proxy in the single-event base and cast it
 * back on request.
 */
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI.Events;

namespace Autodesk.Revit.UI.Events;

public class TransferredProjectStandardsEventArgs : RevitAPISingleEventArgs
{
  internal TransferredProjectStandardsEventArgs(object proxy)
    : base(proxy as TransferredProjectStandardsEventArgsProxy)
  {
  }

  internal TransferredProjectStandardsEventArgsProxy getProxyAsTransferredProjectStandardsEventArgsProxy()
  {
    return getProxy() as TransferredProjectStandardsEventArgsProxy;
  }
}
