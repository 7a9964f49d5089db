/*
 * Wraps a raw MFCDoc pointer in a new UIDocument, creating a separate wrapper on every call.
 */
using Autodesk.Revit.DB;
using autodesk.Revit.UI.Macros;
using Autodesk.Revit.Utility;
using static Module1;

namespace Autodesk.Revit.UI.Macros
{
  class MacrosHelper
  {
    public static unsafe Autodesk.Revit.UI.UIDocument GetDocument(MFCDoc* pMFCDoc)
    {
      return new Autodesk.Revit.UI.UIDocument(pMFCDoc);
    }
  }
}
