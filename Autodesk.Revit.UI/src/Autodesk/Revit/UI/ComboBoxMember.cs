using System;
using System.Windows.Media;
using Autodesk.Revit.DB;
using Autodesk.Windows;
using Autodesk.Revit;

namespace Autodesk.Revit.UI
{
  /// <summary>
  /// Represents one selectable member of a <see cref="ComboBox"/>.
  /// </summary>
  /// <remarks>The ComboBoxMember object is valid until it gets destroyed
  /// by removing it from ComboBox or because owning document got closed.
  /// Catch InvalidOperationException for not being able to perform operations on invalid object.</remarks>
  public class ComboBoxMember : RibbonItem
  {
    internal ComboBoxMember(Autodesk.Windows.RibbonItem item, string parentId) :
      base(item, parentId)
    {
      // Set after the base constructor runs, so this value replaces the item type that the base
      // assigned.
      m_ItemType = RibbonItemType.ComboBoxMember;
    }

    /// <summary>
    /// Sets or gets an image for this ComboBox item.
    /// </summary>
    public ImageSource Image
    {
      get
      {
        ImageSource retVal = getRibbonItem().Image;
        // Keeps this wrapper reachable until the ribbon item call returns; this is repeated after
        // each native access below.
        GC.KeepAlive(this);
        return retVal;
      }
      set
      {
        getRibbonItem().Image = value;
        GC.KeepAlive(this);
      }
    }

    /// <summary>
    /// Gets the group name for this ComboBox item.
    /// </summary>
    public string GroupName
    {
      get
      {
        string retVal = getRibbonItem().GroupName;
        GC.KeepAlive(this);
        return retVal;
      }
    }

    /// <summary>
    /// Internal because GroupName is read-only to API callers, and only this assembly assigns
    /// groups.
    /// </summary>
    internal void setGroupName(string groupName)
    {
      getRibbonItem().GroupName = groupName;
      GC.KeepAlive(this);
    }
  }
}
