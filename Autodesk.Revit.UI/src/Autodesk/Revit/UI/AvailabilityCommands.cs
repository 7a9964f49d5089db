using System.Collections;
using Autodesk.Revit.Utility;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
  /// <summary>
  /// A collection of AvailabilityCommands for use in RevitRibbonCommand integration
  /// </summary>
  class AvailabilityCommands : APIObject
  {
    /// <summary>
    /// Shared by every instance and thread. Hashtable permits concurrent reads alongside a single
    /// writer, but multiple writers need outside locking.
    /// </summary>
    static Hashtable sm_AvailabilityCommandHandlers = new Hashtable();

    internal static Hashtable AccessibilityHandlers { get { return sm_AvailabilityCommandHandlers; } }
  }
}
