/*
 * Holds the working collections for one solve run of a document: a name plus nine lists of option
 * entries, plan views and Revit element ids. Each list sits behind a plain get/set property over a
 * private backing field, so callers fill the lists in place and may also replace them outright.
 * There are two constructors. One adopts the caller's objects as they are. The other starts the
 * name as an empty string and every list empty, so nothing is null until a caller assigns null.
 */
using System.Collections.Generic;
using System.Diagnostics;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

public class SolveItems
{
    /// <summary>
    /// Backing fields are hidden from the debugger with DebuggerBrowsable Never, so only the public
    /// properties that wrap them appear when inspecting an instance.
    /// </summary>
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _DocumentName;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<ScopeBoxOpt> _ScopeBoxOpts;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<ViewPlan> _Extdimviews;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<ViewPlan> _Intdimviews;

    /// <summary>
    /// Holds Revit ElementId values; this class only stores the list and does no work on the
    /// elements themselves.
    /// </summary>
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<ElementId> _DeletedElements;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<BatchPropertyOpt> _BatchPropertyOptions;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<TextOpt> _TextOptions;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<PropertyOpt> _PropertyOptions;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<ObjectOpt> _ObjectOptions;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<TransformOpt> _TransformOptions;

    public string DocumentName
    {
        get
        {
            return _DocumentName;
        }
        set
        {
            _DocumentName = value;
        }
    }

    /// <summary>
    /// The setters assign without a null check, so a caller can leave any list null and later
    /// readers then have to allow for that.
    /// </summary>
    public List<ScopeBoxOpt> ScopeBoxOpts
    {
        get
        {
            return _ScopeBoxOpts;
        }
        set
        {
            _ScopeBoxOpts = value;
        }
    }

    public List<ViewPlan> Extdimviews
    {
        get
        {
            return _Extdimviews;
        }
        set
        {
            _Extdimviews = value;
        }
    }

    public List<ViewPlan> Intdimviews
    {
        get
        {
            return _Intdimviews;
        }
        set
        {
            _Intdimviews = value;
        }
    }

    public List<ElementId> DeletedElements
    {
        get
        {
            return _DeletedElements;
        }
        set
        {
            _DeletedElements = value;
        }
    }

    public List<BatchPropertyOpt> BatchPropertyOptions
    {
        get
        {
            return _BatchPropertyOptions;
        }
        set
        {
            _BatchPropertyOptions = value;
        }
    }

    public List<TextOpt> TextOptions
    {
        get
        {
            return _TextOptions;
        }
        set
        {
            _TextOptions = value;
        }
    }

    public List<PropertyOpt> PropertyOptions
    {
        get
        {
            return _PropertyOptions;
        }
        set
        {
            _PropertyOptions = value;
        }
    }

    public List<ObjectOpt> ObjectOptions
    {
        get
        {
            return _ObjectOptions;
        }
        set
        {
            _ObjectOptions = value;
        }
    }

    public List<TransformOpt> TransformOptions
    {
        get
        {
            return _TransformOptions;
        }
        set
        {
            _TransformOptions = value;
        }
    }

    /// <summary>
    /// Copies each argument's current reference into the matching property. The lists are shared,
    /// not duplicated: items added to or removed from them through the caller's variables show up
    /// here, and the reverse. The ref parameters are only read, so reassigning the caller's
    /// variables afterwards does not change this object, and any null passed in is stored as null.
    /// </summary>
    public SolveItems(
        ref string documentName,
        ref List<ScopeBoxOpt> scopeBoxOpts,
        ref List<ViewPlan> extdimviews,
        ref List<ViewPlan> intdimviews,
        ref List<ElementId> deletedElements,
        ref List<BatchPropertyOpt> batchPropertyOptions,
        ref List<TextOpt> textOptions,
        ref List<PropertyOpt> propertyOptions,
        ref List<ObjectOpt> objectOptions,
        ref List<TransformOpt> transformOptions
    )
    {
        DocumentName = documentName;
        ScopeBoxOpts = scopeBoxOpts;
        Extdimviews = extdimviews;
        Intdimviews = intdimviews;
        DeletedElements = deletedElements;
        BatchPropertyOptions = batchPropertyOptions;
        TextOptions = textOptions;
        PropertyOptions = propertyOptions;
        ObjectOptions = objectOptions;
        TransformOptions = transformOptions;
    }

    /// <summary>
    /// Starts from an empty name and nine new empty lists, so code can call Add on any list
    /// straight away without checking for null.
    /// </summary>
    public SolveItems()
    {
        DocumentName = "";
        ScopeBoxOpts = new List<ScopeBoxOpt>();
        Extdimviews = new List<ViewPlan>();
        Intdimviews = new List<ViewPlan>();
        DeletedElements = new List<ElementId>();
        BatchPropertyOptions = new List<BatchPropertyOpt>();
        TextOptions = new List<TextOpt>();
        PropertyOptions = new List<PropertyOpt>();
        ObjectOptions = new List<ObjectOpt>();
        TransformOptions = new List<TransformOpt>();
    }
}
