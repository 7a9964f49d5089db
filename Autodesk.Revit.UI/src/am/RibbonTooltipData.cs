/*
 * Holds a ribbon tooltip's Content, ExpendedContent and ExpendedImage as plain get/set properties.
 * The constructor fills all three in that order, and none of the values is checked, so a null is
 * kept exactly as given.
 */
using System.Windows.Media;

namespace am;

internal class RibbonTooltipData
{
	private string m_content;

	private string m_ExpendedContent;

	private ImageSource m_expendedImage;

	public string Content
	{
		get
		{
			return m_content;
		}
		set
		{
			m_content = value;
		}
	}

	public string ExpendedContent
	{
		get
		{
			return m_ExpendedContent;
		}
		set
		{
			m_ExpendedContent = value;
		}
	}

	public ImageSource ExpendedImage
	{
		get
		{
			return m_expendedImage;
		}
		set
		{
			m_expendedImage = value;
		}
	}

	public RibbonTooltipData(string content, string expendedConent, ImageSource image)
	{
		m_content = content;
		m_ExpendedContent = expendedConent;
		m_expendedImage = image;
	}
}
