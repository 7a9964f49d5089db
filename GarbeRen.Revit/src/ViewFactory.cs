/*
 * Copies a Revit view into a ViewDto: its id, its name, its view type as an integer and its scale
 * as text. Each parameter is added in GetOrderedParameters order as a ParameterDto that gets
 * AsDouble, AsInteger and AsString, with StorageType showing which one holds the value.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

public class ViewFactory
{
    public ViewFactory()
    {
    }

    public static ViewDto CreateView(Autodesk.Revit.DB.View v)
    {
        var vd = new ViewDto();

        vd.ViewId = v.Id.Value;
        vd.ViewName = v.Name;
        vd.ViewType = (int)v.ViewType;
        vd.ViewScale = v.Scale.ToString();

        foreach (Parameter param in v.GetOrderedParameters())
        {
            var p = new ParameterDto();

            p.IdValue = param.Id.Value.ToString();
            p.DefinitionName = param.Definition.Name;
            p.StorageType = (int)param.StorageType;
            p.AsDouble = param.AsDouble();
            p.AsInteger = param.AsInteger();
            p.AsString = param.AsString();

            vd.Parameters.Add(p);
        }

        return vd;
    }
}
