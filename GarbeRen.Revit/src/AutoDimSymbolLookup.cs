/*
 * Finds the family whose name ordinally equals "AutoDim(GarbeRen)" and returns, packed in an
 * AutoDimSymbols, its types whose Wall or Opening integer parameter is positive.
 */
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	public class AutoDimSymbolLookup
	{
		public static AutoDimSymbols FindAutoDimSymbols(Document doc)
		{
			Logger.LogDebug($"{"AutoDimSymbolLookup"}.{"FindAutoDimSymbols"}");
			var result = new AutoDimSymbols();
			var family = new FilteredElementCollector(doc).OfClass(typeof(Family)).Cast<Family>()
				.FirstOrDefault(f => string.CompareOrdinal(f.Name ?? string.Empty, "AutoDim(GarbeRen)") == 0);
			// Without that family both properties stay null.
			if (family == null)
				return result;
			foreach (ElementId sym in family.GetFamilySymbolIds())
			{
				if (doc.GetElement(sym) is not FamilySymbol s) continue;

				var wallParam = s.LookupParameter("Wall");
				var openParam = s.LookupParameter("Opening");

				// Later matching types overwrite earlier ones, and one type may fill both slots.
				if (wallParam != null && wallParam.AsInteger() > 0)
					result.Wall = s;

				if (openParam != null && openParam.AsInteger() > 0)
					result.Opening = s;
			}
			return result;
		}

	}
}
