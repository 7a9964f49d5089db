/*
 * Event argument types for ribbon combo boxes and text boxes, all deriving from an empty
 * RibbonItemEventArgs. Only the current-changed arguments carry data: they keep the ribbon
 * property-change arguments and the sending ComboBox, and they map the old and new ribbon items to
 * ComboBoxMember objects each time they are read.
 */
using Autodesk.Windows;

using System;

namespace Autodesk.Revit.UI.Events
{
	public class RibbonItemEventArgs : EventArgs
	{
		public RibbonItemEventArgs()
		{
		}
	}

	public class ComboBoxDropDownOpenedEventArgs : RibbonItemEventArgs
	{
		public ComboBoxDropDownOpenedEventArgs()
		{
		}
	}

	public class ComboBoxDropDownClosedEventArgs : RibbonItemEventArgs
	{
		public ComboBoxDropDownClosedEventArgs()
		{
		}
	}

	public class ComboBoxCurrentChangedEventArgs : RibbonItemEventArgs
	{
		private RibbonPropertyChangedEventArgs m_currentChangedEventArgs;

		private ComboBox m_sender;

		public ComboBoxMember OldValue
		{
			get
			{
				Autodesk.Windows.RibbonItem ribbonItem;
				ComboBoxMember result = null;
				// The item's Id is turned into a name and looked up in the sender's name
				// dictionary; a value that is not a ribbon item, or a name with no entry, gives
				// null.
				if ((ribbonItem = (m_currentChangedEventArgs.OldValue as Autodesk.Windows.RibbonItem)) != null && m_sender.m_ItemsNameDictionary.TryGetValue(RibbonItem.getNameFromId(ribbonItem.Id), out result))
				{
					// Keeps this arguments object reachable until the lookup has finished.
					GC.KeepAlive(this);
					return result;
				}
				return null;
			}
		}

		public ComboBoxMember NewValue
		{
			get
			{
				Autodesk.Windows.RibbonItem ribbonItem;
				ComboBoxMember result = null;
				if ((ribbonItem = (m_currentChangedEventArgs.NewValue as Autodesk.Windows.RibbonItem)) != null && m_sender.m_ItemsNameDictionary.TryGetValue(RibbonItem.getNameFromId(ribbonItem.Id), out result))
				{
					GC.KeepAlive(this);
					return result;
				}
				return null;
			}
		}

		internal ComboBoxCurrentChangedEventArgs(ComboBox sender, RibbonPropertyChangedEventArgs e)
		{
			m_currentChangedEventArgs = e;
			m_sender = sender;
		}
	}

	public class TextBoxEnterPressedEventArgs : RibbonItemEventArgs
	{
		public TextBoxEnterPressedEventArgs()
		{
		}
	}
}
