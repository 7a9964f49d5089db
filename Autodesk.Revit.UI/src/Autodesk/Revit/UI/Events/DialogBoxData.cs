/*
 * Holds a dialog's help id and a result that starts at 0. OverrideResult stores a result only
 * while none is set, so the first nonzero override wins.
 */
using System.Runtime.InteropServices;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI.Events;

public class DialogBoxData : APIObject
{
	private string m_pTitle;

	private int m_helpId;

	private int m_result;

	internal unsafe DialogBoxData(int helpId)
		: base(0L)
	{
		m_helpId = helpId;
		m_result = 0;
	}

	public int HelpId => m_helpId;

	[return: MarshalAs(UnmanagedType.U1)]
	public bool OverrideResult(int result)
	{
		// Zero counts as unset, so overriding with 0 returns true but still allows a later
		// override.
		if (Result != 0)
		{
			return false;
		}
		Result = result;
		return true;
	}

	internal int Result
	{
		get
		{
			return m_result;
		}
		private set
		{
			m_result = value;
		}
	}
}
