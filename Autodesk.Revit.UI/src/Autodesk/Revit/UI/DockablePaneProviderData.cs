/*
 * Holds the settings a provider fills in for a dockable pane: its WPF content, initial state,
 * contextual help, editor interaction and default visibility. Content comes either as a fixed
 * FrameworkElement or from an IFrameworkElementCreator, and GetFrameworkElement chooses between
 * the two, preferring the creator.
 */
using System.Runtime.InteropServices;
using System.Windows;

namespace Autodesk.Revit.UI
{
	public class DockablePaneProviderData
	{
		private FrameworkElement _frameworkElement;

		private DockablePaneState _initialState;

		private ContextualHelp _contextualHelp;

		private EditorInteraction _editorInteraction;

		private IFrameworkElementCreator _frameworkElementCreator;

		private bool _visibleByDefault;

		public FrameworkElement FrameworkElement
		{
			get
			{
				return _frameworkElement;
			}
			set
			{
				_frameworkElement = value;
			}
		}

		public IFrameworkElementCreator FrameworkElementCreator
		{
			get
			{
				return _frameworkElementCreator;
			}
			set
			{
				_frameworkElementCreator = value;
			}
		}

		public DockablePaneState InitialState
		{
			get
			{
				return _initialState;
			}
			set
			{
				_initialState = value;
			}
		}

		public ContextualHelp ContextualHelp
		{
			get
			{
				return _contextualHelp;
			}
			set
			{
				_contextualHelp = value;
			}
		}

		public EditorInteraction EditorInteraction
		{
			get
			{
				return _editorInteraction;
			}
			set
			{
				_editorInteraction = value;
			}
		}

		public bool VisibleByDefault
		{
			// U1 marshaling passes this bool as a single byte to and from unmanaged callers.
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				return _visibleByDefault;
			}
			[param: MarshalAs(UnmanagedType.U1)]
			set
			{
				_visibleByDefault = value;
			}
		}

		public DockablePaneProviderData()
		{
			_contextualHelp = null;
			_frameworkElement = null;
			// Initial state and editor interaction start as new default objects rather than null,
			// so their members can be set directly; the pane also starts visible.
			_initialState = new DockablePaneState();
			_editorInteraction = new EditorInteraction();
			_visibleByDefault = true;
			_frameworkElementCreator = null;
		}

		public FrameworkElement GetFrameworkElement()
		{
			// When a creator is set, each call builds a new element and any FrameworkElement
			// assigned directly is ignored.
			IFrameworkElementCreator frameworkElementCreator = _frameworkElementCreator;
			return frameworkElementCreator != null ? frameworkElementCreator.CreateFrameworkElement() : _frameworkElement;
		}
	}
}
