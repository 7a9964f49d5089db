using Microsoft.VisualBasic.CompilerServices;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public partial class LinkedFileOptionDialog
{
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("tcLinks")]
    private TabControl _tcLinks;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("dgRevitLinks2")]
    private DataGrid _dgRevitLinks2;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("dgCADLinks2")]
    private DataGrid _dgCADLinks2;

    internal virtual TabControl tcLinks
    {
        get
        {
            return _tcLinks;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _tcLinks = value;
        }
    }

    internal virtual DataGrid dgRevitLinks2
    {
        get
        {
            return _dgRevitLinks2;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _dgRevitLinks2 = value;
        }
    }

    internal virtual DataGrid dgCADLinks2
    {
        get
        {
            return _dgCADLinks2;
        }
        [MethodImpl(MethodImplOptions.Synchronized)]
        set
        {
            _dgCADLinks2 = value;
        }
    }
}
