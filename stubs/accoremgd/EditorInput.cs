// Stand-in for accoremgd.dll, namespace Autodesk.AutoCAD.EditorInput (AutoCAD managed API):
// the command-line editor. Prompts (GetEntity, GetSelection, GetPoint, GetKeywords, GetString, Drag ...) are
// answered from results a caller prepared beforehand (Editor.PreparedResults, first in first out); with none
// prepared a prompt is cancelled. Messages and Editor.Command strings are recorded.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { Cancel = -5002, Error = -5001, Keyword = -5005, None = 5000, Modeless = 5027, OK = 5100, Other = 5028 }
    public enum SelectionMethod { NonGraphical = 0, PickPoint = 1, Window = 2, Crossing = 3, Fence = 4, SubEntity = 5, Unavailable = -1 }

    public class PromptResult
    {
        public PromptResult(PromptStatus status, string stringResult = "") { Status = status; StringResult = stringResult ?? ""; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
        public override string ToString() => $"({Status},{StringResult})";
    }
    public class PromptEntityResult : PromptResult
    {
        public PromptEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint = default(Point3d), string stringResult = "") : base(status, stringResult) { ObjectId = objectId; PickedPoint = pickedPoint; }
        public ObjectId ObjectId { get; }
        public Point3d PickedPoint { get; }
    }
    public class PromptNestedEntityResult : PromptEntityResult
    {
        public PromptNestedEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint = default(Point3d)) : base(status, objectId, pickedPoint) { }
        public Matrix3d Transform => Matrix3d.Identity;
        public ObjectId[] GetContainers() => new ObjectId[0];
    }
    public class PromptSelectionResult : PromptResult
    {
        public PromptSelectionResult(PromptStatus status, SelectionSet value) : base(status) { Value = value; }
        public SelectionSet Value { get; }
    }
    public class PromptPointResult : PromptResult
    {
        public PromptPointResult(PromptStatus status, Point3d value, string stringResult = "") : base(status, stringResult) { Value = value; }
        public Point3d Value { get; }
    }
    public class PromptDoubleResult : PromptResult
    {
        public PromptDoubleResult(PromptStatus status, double value, string stringResult = "") : base(status, stringResult) { Value = value; }
        public double Value { get; }
    }
    public class PromptIntegerResult : PromptResult
    {
        public PromptIntegerResult(PromptStatus status, int value, string stringResult = "") : base(status, stringResult) { Value = value; }
        public int Value { get; }
    }

    public class Keyword
    {
        internal Keyword(string global, string local, string display) { GlobalName = global; LocalName = local; DisplayName = display; }
        public string GlobalName { get; }
        public string LocalName { get; }
        public string DisplayName { get; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public bool IsReadOnly => false;
    }

    public class KeywordCollection : IEnumerable
    {
        private readonly List<Keyword> _keywords = new List<Keyword>();
        public void Add(string globalName) => Add(globalName, globalName, globalName, true, true);
        public void Add(string globalName, string localName) => Add(globalName, localName, localName, true, true);
        public void Add(string globalName, string localName, string displayName) => Add(globalName, localName, displayName, true, true);
        public void Add(string globalName, string localName, string displayName, bool visible, bool enabled) =>
            _keywords.Add(new Keyword(globalName, localName, displayName) { Visible = visible, Enabled = enabled });
        public void Clear() => _keywords.Clear();
        public int Count => _keywords.Count;
        public Keyword this[int index] => _keywords[index];
        public string Default { get; set; } = "";
        /// <summary>
        /// Ignores showNoDefault, Default and the Visible and Enabled flags and joins every display
        /// name, for example [Yes/No]; AutoCAD leaves hidden keywords out.
        /// </summary>
        public string GetDisplayString(bool showNoDefault) => "[" + string.Join("/", _keywords.Select(k => k.DisplayName)) + "]";
        public IEnumerator GetEnumerator() => _keywords.GetEnumerator();
    }

    public abstract class PromptOptions
    {
        protected PromptOptions(string message) { Message = message ?? ""; }
        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; } = true;
        public bool IsReadOnly => false;
        /// <summary>
        /// Keeps the whole text as the message and adds each global keyword as its own local and
        /// display name, whereas AutoCAD takes the local names from the bracketed part of the
        /// message, in order, and pairs them with the global names.
        /// </summary>
        public void SetMessageAndKeywords(string messageAndKeywords, string globalKeywords)
        {
            Message = messageAndKeywords;
            foreach (var k in (globalKeywords ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) Keywords.Add(k);
        }
    }
    public class PromptEditorOptions : PromptOptions { public PromptEditorOptions(string message) : base(message) { } }

    public class PromptEntityOptions : PromptEditorOptions
    {
        internal readonly List<Type> Allowed = new List<Type>();
        public PromptEntityOptions(string message) : base(message) { }
        public PromptEntityOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
        public bool AllowNone { get; set; }
        public bool AllowObjectOnLockedLayer { get; set; }
        public string RejectMessage { get; private set; }
        public void SetRejectMessage(string message) { RejectMessage = message; }
        /// <summary>
        /// exactMatch is ignored, so derived classes pass too; AutoCAD also requires
        /// SetRejectMessage before this call and throws otherwise, while this stub accepts any
        /// order.
        /// </summary>
        public void AddAllowedClass(Type type, bool exactMatch) { Allowed.Add(type); }
        public void RemoveAllowedClass(Type type) { Allowed.Remove(type); }
    }
    public class PromptNestedEntityOptions : PromptEntityOptions { public PromptNestedEntityOptions(string message) : base(message) { } }

    public class PromptSelectionOptions
    {
        public string MessageForAdding { get; set; } = "";
        public string MessageForRemoval { get; set; } = "";
        public bool SingleOnly { get; set; }
        public bool SinglePickInSpace { get; set; }
        public bool AllowDuplicates { get; set; }
        public bool RejectObjectsFromNonCurrentSpace { get; set; }
        public bool RejectObjectsOnLockedLayers { get; set; }
        public bool RejectPaperspaceViewport { get; set; }
        public bool AllowSubSelections { get; set; }
        public bool ForceSubSelections { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        /// <summary>
        /// Only globalKeywords is read: the keywords argument is ignored, and KeywordInput is never
        /// raised in this stub.
        /// </summary>
        public void SetKeywords(string keywords, string globalKeywords) { foreach (var k in (globalKeywords ?? "").Split(' ')) if (k.Length > 0) Keywords.Add(k); }
        public event EventHandler<SelectionTextInputEventArgs> KeywordInput;
    }
    public class SelectionTextInputEventArgs : EventArgs
    {
        public SelectionTextInputEventArgs(string input) { Input = input; }
        public string Input { get; }
        public void AddObjects(ObjectId[] ids) { }
    }

    public class PromptPointOptions : PromptEditorOptions
    {
        public PromptPointOptions(string message) : base(message) { }
        public PromptPointOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
        public bool LimitsChecked { get; set; }
    }
    public class PromptCornerOptions : PromptEditorOptions
    {
        public PromptCornerOptions(string message, Point3d basePoint) : base(message) { BasePoint = basePoint; }
        public Point3d BasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool AllowNone { get; set; }
    }
    public class PromptKeywordOptions : PromptEditorOptions
    {
        public PromptKeywordOptions(string message) : base(message) { }
        public PromptKeywordOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
    }
    public class PromptStringOptions : PromptEditorOptions
    {
        public PromptStringOptions(string message) : base(message) { }
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; } = "";
        public bool UseDefaultValue { get; set; }
    }
    public class PromptNumericalOptions : PromptEditorOptions
    {
        public PromptNumericalOptions(string message) : base(message) { }
        public bool AllowNone { get; set; }
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public bool UseDefaultValue { get; set; }
    }
    public class PromptIntegerOptions : PromptNumericalOptions
    {
        public PromptIntegerOptions(string message) : base(message) { }
        public int DefaultValue { get; set; }
        public int LowerLimit { get; set; } = int.MinValue;
        public int UpperLimit { get; set; } = int.MaxValue;
    }
    public class PromptDoubleOptions : PromptNumericalOptions
    {
        public PromptDoubleOptions(string message) : base(message) { }
        public double DefaultValue { get; set; }
    }
    public class PromptDistanceOptions : PromptDoubleOptions
    {
        public PromptDistanceOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
        public bool UseDashedLine { get; set; }
    }
    public class PromptAngleOptions : PromptDoubleOptions
    {
        public PromptAngleOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }

    [Serializable]
    public class SelectedObject
    {
        public SelectedObject(ObjectId id, SelectionMethod method, IntPtr gsMarker) { ObjectId = id; SelectionMethod = method; GraphicsSystemMarker = gsMarker; }
        public ObjectId ObjectId { get; }
        public SelectionMethod SelectionMethod { get; }
        public IntPtr GraphicsSystemMarker { get; }
    }

    public class SelectionSet : IEnumerable
    {
        private readonly List<SelectedObject> _items;
        private SelectionSet(IEnumerable<ObjectId> ids) { _items = ids.Select(i => new SelectedObject(i, SelectionMethod.NonGraphical, IntPtr.Zero)).ToList(); }
        public static SelectionSet FromObjectIds(ObjectId[] ids) => new SelectionSet(ids ?? new ObjectId[0]);
        public int Count => _items.Count;
        public SelectedObject this[int index] => _items[index];
        public ObjectId[] GetObjectIds() => _items.Select(i => i.ObjectId).ToArray();
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>Matches entities by DXF type name (0), layer (8) and the &lt;OR / &lt;AND / &lt;NOT groups; other codes are not checked.</summary>
    public class SelectionFilter
    {
        private readonly TypedValue[] _values;
        public SelectionFilter(TypedValue[] value) { _values = value ?? new TypedValue[0]; }
        public TypedValue[] GetFilter() => (TypedValue[])_values.Clone();

        internal bool Matches(Entity e)
        {
            int i = 0;
            return All(e, ref i, null);
        }
        private bool All(Entity e, ref int i, string closing)
        {
            bool ok = true;
            while (i < _values.Length)
            {
                var tv = _values[i++];
                // Any -4 string ending in > closes the current group, and any opener other than
                // <OR or <NOT is read as <AND, so <XOR acts as AND and relational tests such as
                // "<=" or ">" open or close groups instead of comparing the next value as AutoCAD
                // does.
                if (tv.TypeCode == -4)
                {
                    var op = ((string)tv.Value).Trim().ToUpperInvariant();
                    if (op.EndsWith(">")) return ok;
                    if (op == "<OR") ok &= Any(e, ref i);
                    else if (op == "<NOT") ok &= !All(e, ref i, "NOT>");
                    else ok &= All(e, ref i, "AND>");
                    continue;
                }
                ok &= One(e, tv);
            }
            return ok;
        }
        private bool Any(Entity e, ref int i)
        {
            bool ok = false;
            while (i < _values.Length)
            {
                var tv = _values[i++];
                if (tv.TypeCode == -4)
                {
                    var op = ((string)tv.Value).Trim().ToUpperInvariant();
                    if (op.EndsWith(">")) return ok;
                    if (op == "<AND") ok |= All(e, ref i, "AND>");
                    else if (op == "<NOT") ok |= !All(e, ref i, "NOT>");
                    else ok |= Any(e, ref i);
                    continue;
                }
                ok |= One(e, tv);
            }
            return ok;
        }
        private static bool One(Entity e, TypedValue tv)
        {
            switch (tv.TypeCode)
            {
                case 0: return Wild(DxfName(e), tv.Value as string);
                case 8: return Wild(e.Layer, tv.Value as string);
                case 2: return e is BlockReference br ? Wild(br.Name, tv.Value as string) : false;
                case 62: return Convert.ToInt32(tv.Value) == e.ColorIndex;
                default: return true;
            }
        }
        internal static string DxfName(Entity e)
        {
            switch (e)
            {
                case Polyline _: return "LWPOLYLINE";
                case BlockReference _: return "INSERT";
                case MText _: return "MTEXT";
                case AttributeReference _: return "ATTRIB";
                case AttributeDefinition _: return "ATTDEF";
                case DBText _: return "TEXT";
                case RotatedDimension _: case AlignedDimension _: return "DIMENSION";
                case MLeader _: return "MULTILEADER";
                case DBPoint _: return "POINT";
                default: return e.GetRXClass().DxfName;
            }
        }
        private static bool Wild(string value, string pattern)
        {
            if (pattern == null) return false;
            foreach (var p in pattern.Split(','))
            {
                // Only * and ? are wildcards here, with commas separating alternatives, so "A*,B?"
                // matches "Axis" and "B1" but not "B12"; the other AutoCAD wildcard characters
                // such as #, @, [ ], ~ and the backquote match literally.
                var rx = "^" + System.Text.RegularExpressions.Regex.Escape(p.Trim()).Replace("\\*", ".*").Replace("\\?", ".") + "$";
                if (System.Text.RegularExpressions.Regex.IsMatch(value ?? "", rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return true;
            }
            return false;
        }
    }

    public class InputPointContext
    {
        /// <summary>
        /// ComputedPoint and RawPoint are the same point because no object snap or ortho is
        /// applied; in AutoCAD, ComputedPoint includes those adjustments.
        /// </summary>
        internal InputPointContext(Point3d point, ObjectId[] picked) { ComputedPoint = point; RawPoint = point; _picked = picked; }
        private readonly ObjectId[] _picked;
        public Point3d ComputedPoint { get; }
        public Point3d RawPoint { get; }
        public Point3d LastPoint => RawPoint;
        public FullSubentityPath[] GetPickedEntities() => _picked.Select(id => new FullSubentityPath(new[] { id }, new SubentityId(SubentityType.Null, IntPtr.Zero))).ToArray();
        public FullSubentityPath[] GetKeyPointEntities() => new FullSubentityPath[0];
        public bool PointComputed => true;
    }
    public class PointMonitorEventArgs : EventArgs
    {
        internal PointMonitorEventArgs(InputPointContext context) { Context = context; }
        public InputPointContext Context { get; }
        public List<string> ToolTips { get; } = new List<string>();
        public void AppendToolTipText(string value) => ToolTips.Add(value);
        public void Veto() { }
    }
    public delegate void PointMonitorEventHandler(object sender, PointMonitorEventArgs e);

    public sealed class EditorUserInteraction : IDisposable
    {
        public void End() { }
        public void Dispose() { }
    }

    public class PromptSelectionResultEventArgs : EventArgs { }

    /// <summary>The command line of one document.</summary>
    public sealed class Editor
    {
        private readonly Document _doc;
        private ObjectId[] _implied = new ObjectId[0];
        private ViewTableRecord _view = new ViewTableRecord();
        internal Editor(Document doc) { _doc = doc; }

        public Document Document => _doc;
        public bool IsQuiescent => true;
        public bool IsDragging => false;
        public bool UseCommandLineInterface => true;
        public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;
        public event PointMonitorEventHandler PointMonitor;
        public event EventHandler<PromptSelectionResultEventArgs> SelectionAdded;

        /// <summary>Stand-in only: the answers the next prompts give, first in first out.</summary>
        public Queue<PromptResult> PreparedResults { get; } = new Queue<PromptResult>();
        /// <summary>Stand-in only: the text written by WriteMessage.</summary>
        public List<string> Messages { get; } = new List<string>();
        /// <summary>Stand-in only: the prompt messages shown, in order.</summary>
        public List<string> Prompts { get; } = new List<string>();
        /// <summary>Stand-in only: how often the drawing was regenerated.</summary>
        public int RegenCount { get; private set; }
        /// <summary>Stand-in only: raises PointMonitor as if the cursor were at <paramref name="point"/> over <paramref name="picked"/>.</summary>
        public void RaisePointMonitor(Point3d point, params ObjectId[] picked) => PointMonitor?.Invoke(this, new PointMonitorEventArgs(new InputPointContext(point, picked ?? new ObjectId[0])));

        private T Next<T>(string message) where T : PromptResult
        {
            Prompts.Add(message ?? "");
            if (PreparedResults.Count == 0) return null;
            var r = PreparedResults.Dequeue();
            if (r is T t) return t;
            if (r.Status == PromptStatus.OK) throw new InvalidOperationException($"The prepared result {r.GetType().Name} does not answer a prompt for {typeof(T).Name}.");
            return null;
        }

        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));
        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            if (r is PromptEntityResult e)
            {
                // A prepared pick of a class that is not allowed comes back as Error, and
                // AllowNone is not checked; AutoCAD instead shows the reject message and prompts
                // again.
                if (e.Status == PromptStatus.OK && options.Allowed.Count > 0 && !options.Allowed.Any(t => t.IsInstanceOfType(e.ObjectId.GetObject(OpenMode.ForRead))))
                    return new PromptEntityResult(PromptStatus.Error, ObjectId.Null);
                return e;
            }
            return r == null ? new PromptEntityResult(PromptStatus.Cancel, ObjectId.Null) : new PromptEntityResult(r.Status, ObjectId.Null, default(Point3d), r.StringResult);
        }
        public PromptNestedEntityResult GetNestedEntity(PromptNestedEntityOptions options)
        {
            var e = GetEntity(options);
            return new PromptNestedEntityResult(e.Status, e.ObjectId, e.PickedPoint);
        }

        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions(), null);
        public PromptSelectionResult GetSelection(SelectionFilter filter) => GetSelection(new PromptSelectionOptions(), filter);
        public PromptSelectionResult GetSelection(PromptSelectionOptions options) => GetSelection(options, null);
        public PromptSelectionResult GetSelection(PromptSelectionOptions options, SelectionFilter filter)
        {
            var r = Next<PromptResult>(options?.MessageForAdding);
            if (r is PromptSelectionResult s)
            {
                if (s.Status != PromptStatus.OK || filter == null) return s;
                var ids = s.Value.GetObjectIds().Where(id => id.GetObject(OpenMode.ForRead) is Entity en && filter.Matches(en)).ToArray();
                return ids.Length == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids));
            }
            return new PromptSelectionResult(r?.Status ?? PromptStatus.Cancel, null);
        }
        public PromptSelectionResult SelectImplied() =>
            _implied.Length == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(_implied));
        public void SetImpliedSelection(ObjectId[] selectedObjects) { _implied = selectedObjects ?? new ObjectId[0]; }
        public void SetImpliedSelection(SelectionSet selectionSet) { _implied = selectionSet?.GetObjectIds() ?? new ObjectId[0]; }
        /// <summary>
        /// Both return the implied selection; AutoCAD's SelectPrevious gives the previous selection
        /// set and SelectLast the last entity added to the drawing.
        /// </summary>
        public PromptSelectionResult SelectPrevious() => SelectImplied();
        public PromptSelectionResult SelectLast() => SelectImplied();
        public PromptSelectionResult SelectAll() => SelectAll(null);
        /// <summary>Selects every entity of the current space that passes the filter.</summary>
        public PromptSelectionResult SelectAll(SelectionFilter filter)
        {
            // Only the current space is scanned; AutoCAD's SelectAll also takes entities from
            // other layouts.
            var db = _doc.Database;
            var space = (BlockTableRecord)db.CurrentSpaceId.GetObject(OpenMode.ForRead);
            var ids = space.Cast<ObjectId>().Where(id => filter == null || (id.GetObject(OpenMode.ForRead) is Entity e && filter.Matches(e))).ToArray();
            return ids.Length == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids));
        }
        public PromptSelectionResult SelectWindow(Point3d pt1, Point3d pt2) => SelectWindow(pt1, pt2, null);
        public PromptSelectionResult SelectWindow(Point3d pt1, Point3d pt2, SelectionFilter filter) => SelectInside(pt1, pt2, filter, false);
        public PromptSelectionResult SelectCrossingWindow(Point3d pt1, Point3d pt2) => SelectCrossingWindow(pt1, pt2, null);
        public PromptSelectionResult SelectCrossingWindow(Point3d pt1, Point3d pt2, SelectionFilter filter) => SelectInside(pt1, pt2, filter, true);
        /// <summary>
        /// Tests each entity's Bounds box, not its geometry: a crossing from (8,0) to (10,2) picks
        /// a line from (0,0) to (10,10), because its box spans x 0 to 10 and y 0 to 10, although
        /// over x 8 to 10 the line stays at y 8 or above; AutoCAD tests the actual geometry.
        /// Entities without Bounds are never picked.
        /// </summary>
        private PromptSelectionResult SelectInside(Point3d a, Point3d b, SelectionFilter filter, bool crossing)
        {
            double x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y);
            var space = (BlockTableRecord)_doc.Database.CurrentSpaceId.GetObject(OpenMode.ForRead);
            var ids = space.Cast<ObjectId>().Where(id =>
            {
                if (!(id.GetObject(OpenMode.ForRead) is Entity e) || !e.Bounds.HasValue) return false;
                if (filter != null && !filter.Matches(e)) return false;
                var x = e.Bounds.Value;
                return crossing
                    ? x.MinPoint.X <= x1 && x.MaxPoint.X >= x0 && x.MinPoint.Y <= y1 && x.MaxPoint.Y >= y0
                    : x.MinPoint.X >= x0 && x.MaxPoint.X <= x1 && x.MinPoint.Y >= y0 && x.MaxPoint.Y <= y1;
            }).ToArray();
            return ids.Length == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids));
        }

        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));
        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            return r as PromptPointResult ?? new PromptPointResult(r?.Status ?? PromptStatus.Cancel, default(Point3d), r?.StringResult);
        }
        public PromptPointResult GetCorner(string message, Point3d basePoint) => GetCorner(new PromptCornerOptions(message, basePoint));
        public PromptPointResult GetCorner(PromptCornerOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            return r as PromptPointResult ?? new PromptPointResult(r?.Status ?? PromptStatus.Cancel, default(Point3d), r?.StringResult);
        }
        public PromptResult GetKeywords(string message, params string[] globalKeywords)
        {
            var o = new PromptKeywordOptions(message);
            foreach (var k in globalKeywords) o.Keywords.Add(k);
            return GetKeywords(o);
        }
        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            if (r == null) return new PromptResult(PromptStatus.Cancel);
            // An unmatched answer comes back as Error, where AutoCAD rejects it and prompts again;
            // a match is returned as given, so a typed local name stays local, while AutoCAD
            // returns the global name.
            if (r.Status == PromptStatus.OK && !options.AllowArbitraryInput && options.Keywords.Count > 0 &&
                !options.Keywords.Cast<Keyword>().Any(k => string.Equals(k.GlobalName, r.StringResult, StringComparison.OrdinalIgnoreCase) || string.Equals(k.LocalName, r.StringResult, StringComparison.OrdinalIgnoreCase)))
                return new PromptResult(PromptStatus.Error, r.StringResult);
            return r;
        }
        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));
        public PromptResult GetString(PromptStringOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            if (r == null) return new PromptResult(PromptStatus.Cancel);
            if (r.Status == PromptStatus.None && options.UseDefaultValue) return new PromptResult(PromptStatus.OK, options.DefaultValue);
            return r;
        }
        public PromptIntegerResult GetInteger(string message) => GetInteger(new PromptIntegerOptions(message));
        public PromptIntegerResult GetInteger(PromptIntegerOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            // LowerLimit, UpperLimit, AllowZero, AllowNegative and AllowNone are not checked, so a
            // prepared 0 or -5 comes back even when it is forbidden; AutoCAD rejects such input
            // and prompts again.
            return r as PromptIntegerResult ?? new PromptIntegerResult(r?.Status ?? PromptStatus.Cancel, 0, r?.StringResult);
        }
        public PromptDoubleResult GetDouble(string message) => GetDouble(new PromptDoubleOptions(message));
        public PromptDoubleResult GetDouble(PromptDoubleOptions options)
        {
            var r = Next<PromptResult>(options.Message);
            return r as PromptDoubleResult ?? new PromptDoubleResult(r?.Status ?? PromptStatus.Cancel, 0, r?.StringResult);
        }
        /// <summary>
        /// Distance and angle prompts are answered exactly like GetDouble; the base point is not
        /// used, and a picked point never turns into a distance or an angle as it does in AutoCAD.
        /// </summary>
        public PromptDoubleResult GetDistance(string message) => GetDouble(new PromptDistanceOptions(message));
        public PromptDoubleResult GetDistance(PromptDistanceOptions options) => GetDouble(options);
        public PromptDoubleResult GetAngle(string message) => GetDouble(new PromptAngleOptions(message));
        public PromptDoubleResult GetAngle(PromptAngleOptions options) => GetDouble(options);

        /// <summary>Runs a jig: each prepared point result is handed to the jig's Sampler, then the jig updates or draws; a non-point result ends it.</summary>
        public PromptResult Drag(Jig jig)
        {
            while (true)
            {
                var r = Next<PromptResult>("drag");
                if (r == null) return new PromptResult(PromptStatus.Cancel);
                if (!(r is PromptPointResult p) || r.Status != PromptStatus.OK) return r;
                var prompts = new JigPrompts(r);
                var status = jig.RunSampler(prompts);
                if (status == SamplerStatus.Cancel) return new PromptResult(PromptStatus.Cancel);
                // Update or WorldDraw runs even when the sampler returned NoChange; AutoCAD skips
                // them in that case.
                jig.RunUpdate();
                if (PreparedResults.Count == 0 || !(PreparedResults.Peek() is PromptPointResult)) return new PromptResult(PromptStatus.OK);
            }
        }
        /// <summary>
        /// Returns the next prepared result unchanged and never calls the callback, which AutoCAD
        /// calls as the cursor moves.
        /// </summary>
        public PromptResult Drag(SelectionSet selection, string message, DragCallback callback) => Next<PromptResult>(message) ?? new PromptResult(PromptStatus.Cancel);

        public void WriteMessage(string message) => Messages.Add(message);
        public void WriteMessage(string message, params object[] parameter) => Messages.Add(parameter == null || parameter.Length == 0 ? message : string.Format(message, parameter));

        /// <summary>Records the command and its arguments as one string in the document's command log.</summary>
        public void Command(params object[] parameter)
        {
            // Only records the command; AutoCAD runs it synchronously, so no entities or variables
            // change here.
            _doc.CommandLog.Add(string.Join(" ", (parameter ?? new object[0]).Select(p => p?.ToString() ?? "")));
        }
        public System.Threading.Tasks.Task CommandAsync(params object[] parameter) { Command(parameter); return System.Threading.Tasks.Task.FromResult(0); }

        public void Regen() { RegenCount++; }
        public void UpdateScreen() { }
        public void UpdateTiledViewportsFromDatabase() { }
        public void UpdateTiledViewportsInDatabase() { }
        public ViewTableRecord GetCurrentView() => (ViewTableRecord)_view.Clone();
        public void SetCurrentView(ViewTableRecord value) { _view = (ViewTableRecord)value.Clone(); }
        /// <summary>
        /// Each overload returns an object that does nothing, whereas AutoCAD hides the given
        /// window until End or Dispose is called.
        /// </summary>
        public EditorUserInteraction StartUserInteraction(IntPtr hwnd) => new EditorUserInteraction();
        public EditorUserInteraction StartUserInteraction(System.Windows.Window window) => new EditorUserInteraction();
        public EditorUserInteraction StartUserInteraction(System.Windows.Forms.Control modalForm) => new EditorUserInteraction();
        public void TurnForcedPickOn() { }
        public void TurnForcedPickOff() { }
        public void PostCommandPrompt() { }
        public ObjectId ActiveViewportId => ObjectId.Null;
        public ObjectId CurrentViewportObjectId => ObjectId.Null;
    }

    public delegate SamplerStatus DragCallback(Point3d current, ref Matrix3d transformation);

    public enum SamplerStatus { OK = 0, NoChange = 1, Cancel = 2 }
    [Flags]
    public enum UserInputControls
    {
        GovernedByOrthoMode = 1, NullResponseAccepted = 2, DontEchoCancelForCtrlC = 4, DontUpdateLastPoint = 8,
        NoDwgLimitsChecking = 16, NoZeroResponseAccepted = 32, NoNegativeResponseAccepted = 64, Accept3dCoordinates = 128,
        AcceptMouseUpAsPoint = 256, AnyBlankTerminatesInput = 512, InitialBlankTerminatesInput = 1024, AcceptOtherInputString = 2048,
        GovernedByUCSDetect = 4096, NoZDirectionOrtho = 8192, UseBasePointElevation = 32768, Accept = 0
    }
    public enum CursorType { NoSpecialCursor = -1, Crosshair = 0, RectangularCursor = 1, RubberBand = 2, NotRotated = 3, TargetBox = 4, RotatedCrosshair = 5, CrosshairNoRotate = 6, Invisible = 7, EntitySelect = 8, Parallelogram = 9, EntitySelectNoPersp = 10, PkfirstOrGrips = 11, CrosshairDashed = 12 }

    public class JigPromptOptions : PromptOptions
    {
        public JigPromptOptions() : base("") { }
        public JigPromptOptions(string message) : base(message) { }
        public UserInputControls UserInputControls { get; set; }
        public CursorType Cursor { get; set; }
    }
    public class JigPromptGeometryOptions : JigPromptOptions
    {
        public JigPromptGeometryOptions() { }
        public JigPromptGeometryOptions(string message) : base(message) { }
        public Point3d BasePoint { get; set; }
        public bool UseBasePoint { get; set; }
    }
    public class JigPromptPointOptions : JigPromptGeometryOptions
    {
        public JigPromptPointOptions() { }
        public JigPromptPointOptions(string message) : base(message) { }
        public JigPromptPointOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords) { SetMessageAndKeywords(messageAndKeywords, globalKeywords); }
    }
    public class JigPromptDistanceOptions : JigPromptGeometryOptions { public JigPromptDistanceOptions() { } public JigPromptDistanceOptions(string message) : base(message) { } }
    public class JigPromptAngleOptions : JigPromptGeometryOptions { public JigPromptAngleOptions() { } public JigPromptAngleOptions(string message) : base(message) { } }
    public class JigPromptStringOptions : JigPromptOptions { public JigPromptStringOptions() { } public JigPromptStringOptions(string message) : base(message) { } }

    /// <summary>Hands the prepared result of the current drag step to the jig.</summary>
    public sealed class JigPrompts
    {
        private readonly PromptResult _r;
        internal JigPrompts(PromptResult r) { _r = r; }
        public PromptPointResult AcquirePoint() => AcquirePoint(new JigPromptPointOptions());
        public PromptPointResult AcquirePoint(string message) => AcquirePoint(new JigPromptPointOptions(message));
        public PromptPointResult AcquirePoint(JigPromptPointOptions options) => _r as PromptPointResult ?? new PromptPointResult(_r.Status, default(Point3d), _r.StringResult);
        public PromptDoubleResult AcquireDistance(JigPromptDistanceOptions options) => _r as PromptDoubleResult ?? new PromptDoubleResult(_r.Status, _r is PromptPointResult p ? p.Value.DistanceTo(options.BasePoint) : 0);
        public PromptDoubleResult AcquireAngle(JigPromptAngleOptions options) => _r as PromptDoubleResult ?? new PromptDoubleResult(_r.Status, _r is PromptPointResult p ? Math.Atan2(p.Value.Y - options.BasePoint.Y, p.Value.X - options.BasePoint.X) : 0);
        public PromptResult AcquireString(JigPromptStringOptions options) => _r;
    }

    public abstract class Jig
    {
        protected abstract SamplerStatus Sampler(JigPrompts prompts);
        internal SamplerStatus RunSampler(JigPrompts prompts) => Sampler(prompts);
        internal abstract void RunUpdate();
        public virtual PromptResult Drag() => Application.DocumentManager.MdiActiveDocument.Editor.Drag(this);
    }

    /// <summary>A jig that draws its own graphics; WorldDraw is called after every sample.</summary>
    public abstract class DrawJig : Jig
    {
        protected abstract bool WorldDraw(Autodesk.AutoCAD.GraphicsInterface.WorldDraw draw);
        internal override void RunUpdate() => WorldDraw(new Autodesk.AutoCAD.GraphicsInterface.WorldDraw());
    }

    /// <summary>A jig that drags one entity; Update is called after every sample.</summary>
    public abstract class EntityJig : Jig
    {
        protected EntityJig(Entity entity) { Entity = entity; }
        protected Entity Entity { get; }
        public Entity GetEntity() => Entity;
        protected abstract bool Update();
        internal override void RunUpdate() => Update();
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum SubentityType { Null = 0, Face = 1, Edge = 2, Vertex = 3, Mline = 4, Class = 5 }
    [Serializable]
    public struct SubentityId
    {
        public SubentityId(SubentityType type, IntPtr index) { Type = type; IndexPtr = index; }
        public SubentityType Type { get; }
        public IntPtr IndexPtr { get; }
    }
    [Serializable]
    public struct FullSubentityPath
    {
        private readonly ObjectId[] _ids;
        public FullSubentityPath(ObjectId[] objectIds, SubentityId subentId) { _ids = objectIds; SubentId = subentId; }
        public ObjectId[] GetObjectIds() => _ids ?? new ObjectId[0];
        public SubentityId SubentId { get; }
    }
}
