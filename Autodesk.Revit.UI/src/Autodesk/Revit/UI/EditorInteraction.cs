/*
 * Wraps an EditorInteractionType in a settable object; the parameterless constructor picks
 * KeepAlive, which is the value a new DockablePaneProviderData gets.
 */
namespace Autodesk.Revit.UI
{
	public class EditorInteraction
	{
		private EditorInteractionType _interactionType;

		public virtual EditorInteractionType InteractionType
		{
			get
			{
				return _interactionType;
			}
			set
			{
				_interactionType = value;
			}
		}

		public EditorInteraction(EditorInteractionType interactionType)
		{
			_interactionType = interactionType;
		}

		public EditorInteraction()
		{
			_interactionType = EditorInteractionType.KeepAlive;
		}
	}
}
