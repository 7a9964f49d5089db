/*
 * Container for what an external command is given: the UI application, a view and a
 * string-to-string journal dictionary, each of which can be freely set.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

using System.Collections.Generic;

namespace Autodesk.Revit.UI
{
	public class ExternalCommandData : APIObject
	{
		private UIApplication m_pApplication;
		private View m_pView;
		private IDictionary<string, string> m_pJournalData;

		public UIApplication Application
		{
			get
			{
				return m_pApplication;
			}
			set
			{
				m_pApplication = value;
			}
		}

		public View View
		{
			get
			{
				return m_pView;
			}
			set
			{
				m_pView = value;
			}
		}

		public IDictionary<string, string> JournalData
		{
			get
			{
				return m_pJournalData;
			}
			set
			{
				m_pJournalData = value;
			}
		}

		/// <summary>
		/// Internal, so only this assembly creates instances; all three fields stay null until they
		/// are set.
		/// </summary>
		internal ExternalCommandData()
			: base((long)0)
		{
		}
	}
}
