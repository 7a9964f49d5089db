/*
 * Plain data holder for a unit's name and path, plus FarthestLeft and FarthestRight doubles that
 * callers fill in; nothing is computed here.
 */
using System.Diagnostics;

namespace GarbeRen.Revit.Models;

public class MultiFamilyUnit
{
  /// <summary>
  /// Hides the backing fields in the debugger so only the properties are shown.
  /// </summary>
  [DebuggerBrowsable(DebuggerBrowsableState.Never)]
  private string _UnitName;
  public string UnitName {
    get { return _UnitName; }
    set { _UnitName = value; }
  }

  [DebuggerBrowsable(DebuggerBrowsableState.Never)]
  private string _UnitPath;
  public string UnitPath {
    get { return _UnitPath; }
    set { _UnitPath = value; }
  }

  public double FarthestLeft;
  public double FarthestRight;
}
