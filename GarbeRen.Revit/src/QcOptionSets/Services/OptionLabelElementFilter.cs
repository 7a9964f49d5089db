/*
 * Decides whether a Revit element carries any option-label extensible-storage entity. The element
 * is wrapped in an element DAO, and each label schema is tried in turn. The method returns true at
 * the first entity that reports IsValid, and false when none does.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit.QcOptionSets.Services;

internal class OptionLabelElementFilter
{
    public OptionLabelElementFilter()
    {
    }

    internal static bool IsOptionLabelElement(Element elem)
    {
        Logger.LogDebug($"OptionLabelElementFilter.IsOptionLabelElement");
        // Each schema lookup casts the factory result to the concrete ElementDao, so an
        // IElementDao of another class would throw InvalidCastException. The order of the checks
        // affects only how soon the method returns, never the result.
        IElementDao ed = ElementDaoFactory.Create(elem);
        if (ed.GetEntity(SchemaProvider.ObjectOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.PropertyOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.TextOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.TransformOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.ScopeBoxOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.ExtOpeningAutoDimLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.IntAutoDimWallOverrideLabelSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.IntAutoDimLineLabelsSchema((ElementDao)ed)).IsValid()) return true;
        if (ed.GetEntity(SchemaProvider.LinkedFileOptionLabelSchema((ElementDao)ed)).IsValid()) return true;
        return false;
    }
}
