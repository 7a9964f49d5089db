using System;
using System.Linq;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	internal static partial class RdoScopeBoxManager
	{
		/// <summary>
		/// Drops the scope box from every datum (reference plane, level, grid) that names it in
		/// its scope box parameter, so a copied box starts with no datum attached; the planes are
		/// associated again afterwards. Must run inside an open transaction. A datum that refuses
		/// the change is logged and skipped.
		/// </summary>
		internal static void ClearDatumAssociations(Document doc, ElementId scopeBoxId)
		{
			Logger.LogDebug("RdoScopeBoxManager.ClearDatumAssociations", null);

			if (scopeBoxId is null || scopeBoxId == ElementId.InvalidElementId) return;

			var datums = new FilteredElementCollector(doc).OfClass(typeof(ReferencePlane)).ToElements()
				.Concat(new FilteredElementCollector(doc).OfClass(typeof(Level)).ToElements())
				.Concat(new FilteredElementCollector(doc).OfClass(typeof(Grid)).ToElements());

			foreach (Element datum in datums)
			{
				Parameter voiParam = datum.get_Parameter(BuiltInParameter.DATUM_VOLUME_OF_INTEREST);
				if (voiParam is null || voiParam.IsReadOnly || voiParam.AsElementId() != scopeBoxId) continue;
				try
				{
					voiParam.Set(ElementId.InvalidElementId);
				}
				catch (Exception ex)
				{
					Logger.LogWarning($"RdoScopeBoxManager.ClearDatumAssociations: {ex.Message}");
				}
			}
		}
	}
}
