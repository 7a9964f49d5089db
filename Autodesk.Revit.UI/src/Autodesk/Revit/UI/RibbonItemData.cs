using System.Windows.Media;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
  /// <summary>
  /// An abstract class that serves as the base for PushButtonData, SplitButtonData,
  /// PulldownButtonData, and PanelButtonData. This class contains shared members of the
  /// ribbon items (like long description, tooltip image) and ContextualHelp which is useful
  /// for associating help files with a ribbon item.
  /// </summary>
  public class RibbonItemData : ItemData
  {
    /// <summary>
    /// Starts out null, so LongDescription reads null until a caller assigns a value.
    /// </summary>
    private string m_longDescription;
    /// <summary>
    /// Null means the item shows no tooltip image; there is no default image.
    /// </summary>
    private ImageSource m_tooltipImage = null;
    /// <summary>
    /// Kept behind a get/set method pair instead of a property, and stays null until
    /// SetContextualHelp is called.
    /// </summary>
    private ContextualHelp m_contextualHelp = null;

    /// <summary>
    /// Protected constructor, accessible solely by inheritors.
    /// </summary>
    protected RibbonItemData(string name) : base(name)
    {
    }

    /// <summary>
    /// The long description for this ribbon item. Shown as additional descriptive text if the 
    /// item is visible to the user.
    /// </summary>
    public string LongDescription
    {
      get { return m_longDescription; }
      set { m_longDescription = value; }
    }

    /// <summary>
    /// The image to be shown by hovering the cursor over the ribbon item.
    /// </summary>
    public ImageSource ToolTipImage
    {
      get { return m_tooltipImage; }
      set { m_tooltipImage = value; }
    }

    /// <summary>
    /// Retrieve the ContextualHelp associated with this ribbon item.
    /// </summary>
    public ContextualHelp GetContextualHelp()
    {
      return m_contextualHelp;
    }

    /// <summary>
    /// Sets the ContextualHelp associated with this ribbon item.
    /// </summary>
    /// <param name="contextualHelp">The contextual help.</param>
    public void SetContextualHelp(ContextualHelp contextualHelp)
    {
      // The reference is stored as given, so passing null clears any help that was set before.
      m_contextualHelp = contextualHelp;
    }
  }
}
