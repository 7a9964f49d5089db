/*
 * Holds the change record for one unit: an integer index plus nine independent boolean flags, each
 * a get/set property over a private field. Nothing in the class links the flags or checks values,
 * so callers decide which flags to set and how to act on them. A new instance reports every flag
 * as false and an index of 0.
 */
using System.Diagnostics;

namespace GarbeRen.Revit
{
    public class UnitChangeInfo
    {
        /// <summary>
        /// Each backing field is hidden from the debugger's variable windows, so only the matching
        /// public property shows during debugging.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int _UnitIndex;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _NeedsResolve;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _NeedsRepositioning;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _ProjectFileChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _OffsetChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _OptionSelectionsChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _MirrorProjectChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _UsePreviouslySolvedProjectChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _PublishSettingsChanged;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _JobDetailsChanged;

        /// <summary>
        /// Sets all nine flags false through their properties, which matches the default a bool
        /// field already has. UnitIndex is not assigned here, so it stays 0 until a caller sets it.
        /// </summary>
        public UnitChangeInfo()
        {
            NeedsResolve = false;
            NeedsRepositioning = false;
            ProjectFileChanged = false;
            OffsetChanged = false;
            OptionSelectionsChanged = false;
            MirrorProjectChanged = false;
            UsePreviouslySolvedProjectChanged = false;
            PublishSettingsChanged = false;
            JobDetailsChanged = false;
        }

        /// <summary>
        /// No range check is made, so any int is stored as given, including negative values.
        /// </summary>
        public int UnitIndex
        {
            get { return _UnitIndex; }
            set { _UnitIndex = value; }
        }

        /// <summary>
        /// Setting one flag never changes another; for example, setting this to true leaves
        /// NeedsRepositioning false.
        /// </summary>
        public bool NeedsResolve
        {
            get { return _NeedsResolve; }
            set { _NeedsResolve = value; }
        }

        public bool NeedsRepositioning
        {
            get { return _NeedsRepositioning; }
            set { _NeedsRepositioning = value; }
        }

        public bool ProjectFileChanged
        {
            get { return _ProjectFileChanged; }
            set { _ProjectFileChanged = value; }
        }

        public bool OffsetChanged
        {
            get { return _OffsetChanged; }
            set { _OffsetChanged = value; }
        }

        public bool OptionSelectionsChanged
        {
            get { return _OptionSelectionsChanged; }
            set { _OptionSelectionsChanged = value; }
        }

        public bool MirrorProjectChanged
        {
            get { return _MirrorProjectChanged; }
            set { _MirrorProjectChanged = value; }
        }

        public bool UsePreviouslySolvedProjectChanged
        {
            get { return _UsePreviouslySolvedProjectChanged; }
            set { _UsePreviouslySolvedProjectChanged = value; }
        }

        public bool PublishSettingsChanged
        {
            get { return _PublishSettingsChanged; }
            set { _PublishSettingsChanged = value; }
        }

        /// <summary>
        /// Like the other flags, this one keeps the value it was last given until a caller resets
        /// it.
        /// </summary>
        public bool JobDetailsChanged
        {
            get { return _JobDetailsChanged; }
            set { _JobDetailsChanged = value; }
        }
    }
}
