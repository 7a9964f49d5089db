using Autodesk.Windows;
using System;

namespace Autodesk.Revit.UI
{
  /// <summary>
  /// This class allows you to manage the item data for ToggleButton.
  /// </summary>
  public class ToggleButtonData : PushButtonData
  {
    /// <summary>
    ///   Initializes a new instance of the ToggleButtonData class with the specified name, text.
    /// </summary>
    /// <param name="name">Specifies the ToggleButton name.</param>
    /// <param name="text">Specifies text that appears on the ToggleButton.</param>
    public ToggleButtonData(string name, string text)
      : base(name, text)
    {
    }

    /// <summary>
    ///   Initializes a new instance of the ToggleButtonData class
    /// with the specified name, text, assembly full name and class full name.
    /// </summary>
    /// <param name="name">Specifies the ToggleButton name.</param>
    /// <param name="text">Specifies text that appears on the ToggleButton.</param>
    /// <param name="assemblyName">Specifies the full name of the assembly.</param>
    /// <param name="className">Specifies the full name of the class which 
    /// implements IExternalCommand.</param>
    public ToggleButtonData(string name, string text, string assemblyName, string className)
      : base(name, text, assemblyName, className)
    {
      // Set only after every check passes. If either check throws, the finally block disposes the
      // partly built object and the exception still propagates.
      bool flag = false;
      try
      {
        // These checks run after the base constructor, so the base already holds the values being
        // checked.
        ArgumentChecks.checkNotNull(className, "className");
        ArgumentChecks.checkNotNull(assemblyName, "assemblyName");
        GC.KeepAlive(this);
        flag = true;
      }
      finally
      {
        if (!flag)
          this.Dispose(true);
      }
    }

    internal static ToggleButton createToggleButton(
      ToggleButtonData toggleButtonData,
      string parentId)
    {
      // The "as" cast yields null rather than throwing when the created button is not a
      // ToggleButton.
      return PushButtonData.createButton(toggleButtonData, false, parentId) as ToggleButton;
    }
  }
}
