// Stand-in for the Revit API (RevitAPI.dll): Autodesk.Revit.DB.Macros MacroManager, MacroModule and
// Macro (019's MacroLevel and DocumentMacroOptions enums are compiled in beside them). Each
// application and document has one manager; its modules and macros are what the host adds.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Autodesk.Revit.ApplicationServices;

namespace Autodesk.Revit.DB.Macros
{
    public class MacroManager : IEnumerable<MacroModule>
    {
        private static readonly ConditionalWeakTable<object, MacroManager> managers = new ConditionalWeakTable<object, MacroManager>();
        private readonly List<MacroModule> modules = new List<MacroModule>();

        private MacroManager(MacroLevel level) { MacroLevel = level; }

        public MacroLevel MacroLevel { get; }
        public static MacroManager GetMacroManager(Application application) => managers.GetValue(application, _ => new MacroManager(MacroLevel.Application));
        public static MacroManager GetMacroManager(Document document) => managers.GetValue(document, _ => new MacroManager(MacroLevel.Document));

        /// <summary>Adds a module (host hook: the host loads the macro modules).</summary>
        public MacroModule AddModule(string name)
        {
            var m = new MacroModule(name);
            modules.Add(m);
            return m;
        }
        public IEnumerator<MacroModule> GetEnumerator() => modules.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class MacroModule : IEnumerable<Macro>
    {
        private readonly List<Macro> macros = new List<Macro>();
        internal MacroModule(string name) { Name = name; }
        public string Name { get; }
        public Macro GetMacro(string macroName) => macros.FirstOrDefault(m => m.Name == macroName);
        /// <summary>Adds a macro that runs the given action (host hook).</summary>
        public Macro AddMacro(string name, Action body)
        {
            var m = new Macro(name, body);
            macros.Add(m);
            return m;
        }
        public IEnumerator<Macro> GetEnumerator() => macros.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Macro
    {
        private readonly Action body;
        internal Macro(string name, Action body) { Name = name; this.body = body; }
        public string Name { get; }
        public void Execute() => body?.Invoke();
    }
}
