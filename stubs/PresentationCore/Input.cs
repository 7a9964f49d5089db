// Stand-in for System.Windows.Input.Cursor, Cursors and Mouse.OverrideCursor of WPF's PresentationCore,
// which Mono lacks: the wait cursor that the AutoCAD side's long jobs set and restore (008 WaitCursor).
namespace System.Windows.Input
{
    public sealed class Cursor
    {
        internal Cursor(string name) { Name = name; }
        internal string Name { get; }
        public override string ToString() => Name;
    }

    public static class Cursors
    {
        public static Cursor Arrow { get; } = new Cursor("Arrow");
        public static Cursor Wait { get; } = new Cursor("Wait");
    }

    public static class Mouse
    {
        /// <summary>The cursor shown over the whole application, or Nothing for each control's own.</summary>
        public static Cursor OverrideCursor { get; set; }
    }
}
