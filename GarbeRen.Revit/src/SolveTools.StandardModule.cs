using GarbeRen.Common;
using GarbeRen.Common.Models;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Helpers;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule]
    public sealed partial class SolveTools
    {
    }
}
