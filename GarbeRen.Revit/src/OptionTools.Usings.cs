using System.Security.Cryptography;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
    }
}
