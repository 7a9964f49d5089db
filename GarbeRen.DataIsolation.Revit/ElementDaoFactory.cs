using Autodesk.Revit.DB;

namespace GarbeRen.DataIsolation;

/// <summary>
/// Hands out the DAO through which an element's extensible-storage entities are read and written.
/// </summary>
public static class ElementDaoFactory
{
	/// <summary>
	/// Returns null for a null element, so callers can test the result before use.
	/// </summary>
	public static ElementDao Create(Element element)
	{
		return element == null ? null : new ElementDao(element);
	}
}
