/*
 * Holds mutable state shared across view-processing steps: collectors, a level, an area scheme,
 * three schema descriptors, an element and two counters. The properties are bare field wrappers
 * with no checks. Every value starts null or 0 until a caller assigns it, and the counters change
 * only when callers update them.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.Revit
{
    public class ProcessViewContext
    {
        /// <summary>
        /// A FilteredElementCollector is narrowed in place when filters are applied to it. If one
        /// collector is shared across steps, a filter added by one step also narrows it for every
        /// later step.
        /// </summary>
        private FilteredElementCollector _cViewPlans;

        private Level _lowLevel;

        private AreaScheme _gas;

        private SchemaDto _schemMasterSetView;

        private SchemaDto _schemMasterSetData;

        /// <summary>
        /// This collector is narrowed in place in the same way, so it must be re-collected if a
        /// step needs it unfiltered.
        /// </summary>
        private FilteredElementCollector _cRevitLinkTypes;

        private Element _pinfo;

        private SchemaDto _schemMapping;

        /// <summary>
        /// Both counters start at 0. Nothing here increments them, so callers must update them.
        /// </summary>
        private int _NumSelected;

        private int _NumViewsCreated;

        public ProcessViewContext()
        {
        }

        public FilteredElementCollector cViewPlans
        {
            get => _cViewPlans;
            set => _cViewPlans = value;
        }

        public Level lowLevel
        {
            get => _lowLevel;
            set => _lowLevel = value;
        }

        public AreaScheme gas
        {
            get => _gas;
            set => _gas = value;
        }

        public SchemaDto schemMasterSetView
        {
            get => _schemMasterSetView;
            set => _schemMasterSetView = value;
        }

        public SchemaDto schemMasterSetData
        {
            get => _schemMasterSetData;
            set => _schemMasterSetData = value;
        }

        public FilteredElementCollector cRevitLinkTypes
        {
            get => _cRevitLinkTypes;
            set => _cRevitLinkTypes = value;
        }

        public Element pinfo
        {
            get => _pinfo;
            set => _pinfo = value;
        }

        public SchemaDto schemMapping
        {
            get => _schemMapping;
            set => _schemMapping = value;
        }

        public int NumSelected
        {
            get => _NumSelected;
            set => _NumSelected = value;
        }

        public int NumViewsCreated
        {
            get => _NumViewsCreated;
            set => _NumViewsCreated = value;
        }
    }
}
