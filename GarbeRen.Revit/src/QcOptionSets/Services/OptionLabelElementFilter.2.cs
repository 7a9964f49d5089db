/*
 * Decides whether an element carries any GarbeRen label data. It wraps the element in an element
 * DAO, then probes a fixed series of nine schemas from SchemaProvider, each built for that same
 * DAO. The first schema whose entity reports valid ends the search with true; the order only
 * affects how many lookups run.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    internal class OptionLabelElementFilter
    {
        /// <summary>
        /// Returns true when the element carries any GarbeRen QC option label (any param-data domain or scope-box label).
        /// </summary>
        internal static bool IsOptionLabelElement(Element elem)
        {
            Logger.LogDebug($"OptionLabelElementFilter.IsOptionLabelElement", null);
            // The factory result is cast back to ElementDao for every schema call, so it must be
            // that concrete type or each cast throws.
            IElementDao elementDao = ElementDaoFactory.Create(elem);

            if (elementDao.GetEntity(SchemaProvider.ObjectOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.PropertyOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.TextOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.TransformOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.ScopeBoxOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.ExtOpeningAutoDimLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.IntAutoDimWallOverrideLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.IntAutoDimLineLabelsSchema((ElementDao)elementDao)).IsValid())
                return true;

            if (elementDao.GetEntity(SchemaProvider.LinkedFileOptionLabelSchema((ElementDao)elementDao)).IsValid())
                return true;

            // Reached only when all nine lookups returned invalid entities.
            return false;
        }
    }
}
