/*
 * Extends the Revit external application class with a query that reports, as a boxed boolean,
 * whether GarbeRenAvailable.IsSIP is set.
 */
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Services;
using GarbeRen.PostHog;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.Enums;
using GarbeRen.Revit.Extensions;
using GarbeRen.Revit.Revit.CommandHandlers.Synchronization;
using GarbeRen.Revit.Services;
using GarbeRen.Revit.Utilities;
using GarbeRen.Revit.Utilities.ExtensibleStorage;
using GarbeRen.Revit.Utilities.Elvarix.User;
using Microsoft.Win32;
using ZENRERO.Pipeline.SharedLib.Core;
using Path = System.IO.Path;
using static Autodesk.Revit.UI.Macros.DataConversion;

namespace GarbeRen.Revit;

public partial class ExtApp : IExternalApplication
{        
    /// <summary>
    /// The return type is object rather than bool, so callers get a boxed value and must cast it
    /// before testing it.
    /// </summary>
    public object IsActionRunning()
    {
        // The result depends only on GarbeRenAvailable.IsSIP; no running action is actually checked
        // here.
        if (GarbeRenAvailable.IsSIP)
            return true;
        // Reached whenever IsSIP is false.
        return false;
    }
}
