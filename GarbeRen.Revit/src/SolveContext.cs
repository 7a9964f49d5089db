/*
 * Carries the state of one solve as settable properties. These hold the option set and option
 * selections, every project file and the chosen subset, the views to export, the project
 * directory, the solve items, the handler and the Revit save-as options. Each property simply
 * reads or writes its backing field with no validation, copying or change notification. A new
 * instance leaves every property null until a caller assigns it. Lists are stored by reference, so
 * adding to SelProjectFiles, ExportViews, SolveItemsList or OptSels through this context also
 * changes the list the caller assigned.
 */
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class SolveContext
    {
        /// <summary>
        /// DebuggerBrowsable Never hides each backing field from the debugger's variable windows,
        /// so only the matching property is shown.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private GarbeRen.Common.Models.OptSet _Ost;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.Collections.Generic.IEnumerable<GarbeRen.Common.Models.RevitProjectFile> _AllProjectFiles;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.Collections.Generic.List<GarbeRen.Common.Models.RevitProjectFile> _SelProjectFiles;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.Collections.Generic.List<GarbeRen.Revit.Models.ViewModel> _ExportViews;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.IO.DirectoryInfo _DiProj;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.Collections.Generic.List<GarbeRen.Revit.Models.SolveItems> _SolveItemsList;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private SolveHandler _Handler;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private Autodesk.Revit.DB.SaveAsOptions _Sao;
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> _OptSels;

        public SolveContext() : base()
        {
        }

        public GarbeRen.Common.Models.OptSet Ost
        {
            get
            {
                return _Ost;
            }

            set
            {
                _Ost = value;
            }
        }

        /// <summary>
        /// AllProjectFiles is typed as IEnumerable, unlike the List-typed selection. If a deferred
        /// query is assigned, it is evaluated again on each enumeration.
        /// </summary>
        public System.Collections.Generic.IEnumerable<GarbeRen.Common.Models.RevitProjectFile> AllProjectFiles
        {
            get
            {
                return _AllProjectFiles;
            }

            set
            {
                _AllProjectFiles = value;
            }
        }

        /// <summary>
        /// SelProjectFiles is a separate list with no link to AllProjectFiles, and nothing in this
        /// class keeps it a subset of that sequence.
        /// </summary>
        public System.Collections.Generic.List<GarbeRen.Common.Models.RevitProjectFile> SelProjectFiles
        {
            get
            {
                return _SelProjectFiles;
            }

            set
            {
                _SelProjectFiles = value;
            }
        }

        public System.Collections.Generic.List<GarbeRen.Revit.Models.ViewModel> ExportViews
        {
            get
            {
                return _ExportViews;
            }

            set
            {
                _ExportViews = value;
            }
        }

        public System.IO.DirectoryInfo DiProj
        {
            get
            {
                return _DiProj;
            }

            set
            {
                _DiProj = value;
            }
        }

        public System.Collections.Generic.List<GarbeRen.Revit.Models.SolveItems> SolveItemsList
        {
            get
            {
                return _SolveItemsList;
            }

            set
            {
                _SolveItemsList = value;
            }
        }

        public SolveHandler Handler
        {
            get
            {
                return _Handler;
            }

            set
            {
                _Handler = value;
            }
        }

        /// <summary>
        /// The context never creates a SaveAsOptions object, so Sao stays null until a caller
        /// assigns one.
        /// </summary>
        public Autodesk.Revit.DB.SaveAsOptions Sao
        {
            get
            {
                return _Sao;
            }

            set
            {
                _Sao = value;
            }
        }

        public System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> OptSels
        {
            get
            {
                return _OptSels;
            }

            set
            {
                _OptSels = value;
            }
        }
    }
}
