/*
 * Passes write-only assembly, class and availability class names straight to setter methods. A
 * flag marks whether the button sits in a pulldown, and when it is set, setting the item text also
 * copies the text to the ribbon item's Name.
 */
using Autodesk.Windows;
using System.Runtime.InteropServices;

namespace Autodesk.Revit.UI;

public partial class PushButton : RibbonButton
{
	private bool m_isInPulldown;

	public string AssemblyName
	{
		set
		{
			setAssemblyName(value);
		}
	}

	public string ClassName
	{
		set
		{
			setClassName(value);
		}
	}

	public string AvailabilityClassName
	{
		set
		{
			setAvailabilityClassName(value);
		}
	}

	internal bool isInPulldown
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			return m_isInPulldown;
		}
		[param: MarshalAs(UnmanagedType.U1)]
		set
		{
			m_isInPulldown = value;
		}
	}

	internal Autodesk.Windows.RibbonButton getRibbonButton()
	{
		// Yields null when the wrapped item is not an Autodesk.Windows.RibbonButton.
		return getRibbonItem() as Autodesk.Windows.RibbonButton;
	}

	protected override void setItemText([MarshalAs(UnmanagedType.LPWStr)] string text)
	{
		base.setItemText(text);
		if (isInPulldown)
		{
			getRibbonItem().Name = text;
		}
		// Keeps this wrapper reachable until the ribbon item calls above have finished.
		System.GC.KeepAlive(this);
	}
}
