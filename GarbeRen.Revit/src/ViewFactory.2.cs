/*
 * Copies a Revit view into a plain ViewDto: its id, name, view type as an integer and scale as
 * text, plus one ParameterDto for each parameter in the view's ordered list.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public class ViewFactory
    {
        public ViewFactory() { }

        public static ViewDto CreateView(Autodesk.Revit.DB.View v)
        {
            ViewDto viewDto = new ViewDto();
            viewDto.ViewId = v.Id.Value;
            viewDto.ViewName = v.Name;
            viewDto.ViewType = (int)v.ViewType;
            viewDto.ViewScale = Conversions.ToString(v.Scale);

            foreach (Parameter parameter in v.GetOrderedParameters())
            {
                ParameterDto paramDto = new ParameterDto();
                paramDto.IdValue = Conversions.ToString(parameter.Id.Value);
                paramDto.DefinitionName = parameter.Definition.Name;
                paramDto.StorageType = (int)parameter.StorageType;
                // All three getters are read for every parameter whatever its storage type, and
                // StorageType tells a reader which of them is meaningful.
                paramDto.AsDouble = parameter.AsDouble();
                paramDto.AsInteger = parameter.AsInteger();
                paramDto.AsString = parameter.AsString();
                viewDto.Parameters.Add(paramDto);
            }


            return viewDto;
        }
    }
}
