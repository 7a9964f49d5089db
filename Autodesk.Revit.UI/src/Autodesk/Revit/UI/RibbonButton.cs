/*
 * Wraps a ribbon item so that its large and small images are read and written directly on the
 * underlying item. It also reports whether the global ribbon command can currently execute the
 * item. The accessors call GC.KeepAlive after using the item so this wrapper stays reachable until
 * that call returns.
 */
using Autodesk.Windows;
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media;

namespace Autodesk.Revit.UI;

public class RibbonButton : RibbonItem
{
	public ImageSource LargeImage
	{
		get
		{
			ImageSource largeImage = getRibbonItem().LargeImage;
			GC.KeepAlive(this);
			return largeImage;
		}
		set
		{
			getRibbonItem().LargeImage = value;
			GC.KeepAlive(this);
		}
	}

	public ImageSource Image
	{
		get
		{
			ImageSource image = getRibbonItem().Image;
			GC.KeepAlive(this);
			return image;
		}
		set
		{
			getRibbonItem().Image = value;
			GC.KeepAlive(this);
		}
	}

	public bool IsEnabledByContext
	{
		[return: MarshalAs(UnmanagedType.U1)]
		get
		{
			RibbonCommandItem ribbonCommandItem = getRibbonItem() as RibbonCommandItem;
			// An item that is not a command item, and a missing global command, both read as not
			// enabled.
			if (ribbonCommandItem == null)
			{
				return false;
			}
			if (UIFramework.RibbonGlobalHandler.Command == null)
			{
				GC.KeepAlive(this);
				return false;
			}
			bool result = UIFramework.RibbonGlobalHandler.Command.CanExecute(ribbonCommandItem);
			GC.KeepAlive(this);
			return result;
		}
	}

	protected RibbonButton(Autodesk.Windows.RibbonButton item, string parentId)
		: base(item, parentId)
	{
	}
}
