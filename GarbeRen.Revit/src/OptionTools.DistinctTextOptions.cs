/*
 * Groups elements that share an equivalent text option. Each element's option is built and
 * compared with the options gathered so far; it becomes a new group or joins the matching one, so
 * the groups keep first-seen order.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace GarbeRen.Revit;

public static partial class OptionTools
{
    public static List<TextOpt> GetDistinctTextOptions(Document doc, List<Element> _elems)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctTextOptions)}");
        var textOptions = new List<TextOpt>();
        foreach (var _elem in _elems)
        {
            var tmpTextOption = GetTextOption(doc, _elem);
            // A null result means no gathered option matches, so this element starts a new group.
            var duplicateTextOption = tmpTextOption.FindDuplicate(textOptions);

            //Check if duplicate
            if (duplicateTextOption == null)
            {
                //No match found
                tmpTextOption.Elems.Add(_elem);
                textOptions.Add(tmpTextOption);
            }
            else
            {
                //Add to existing list
                duplicateTextOption.Elems.Add(_elem);
            }
        }

        // An empty element list gives an empty result.
        return textOptions;
    }

}
