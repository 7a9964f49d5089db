/*
 * Adds a message text and dialog type, both set by the constructor, to the dialog data. Disposal
 * runs an empty managed cleanup and then the base Dispose.
 */
using System.Runtime.InteropServices;

namespace Autodesk.Revit.UI.Events;

public class MessageBoxData : DialogBoxData
{
	private string m_pMessage;

	private int m_dialogType;

	public string Message => m_pMessage;

	public int DialogType => m_dialogType;

	internal MessageBoxData(string message, int type, int helpId)
		: base(helpId)
	{
		m_pMessage = message;
		m_dialogType = type;
	}

	private void ReleaseManagedResources()
	{
	}

	protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
	{
		if (disposing)
		{
			// The finally block makes base.Dispose(true) run even if the managed cleanup throws.
			try
			{
				ReleaseManagedResources();
			}
			finally
			{
				base.Dispose(true);
			}
		}
		else
		{
			base.Dispose(false);
		}
	}
}
