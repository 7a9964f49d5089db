/*
 * Mutable bag of state handed between processing steps. It holds collectors for plan views and
 * link types, a level, an area scheme, an element named pinfo, three SchemaDto entries and two
 * counters. There is no logic and no validation: every reference starts null and every counter
 * starts at 0, so a reader must make sure a property was filled before using it.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit
{
    public class ProcessViewContext
    {
        /// <summary>
        /// Filtering methods on a FilteredElementCollector narrow that same collector and return
        /// it, so a filter one step adds to a shared collector also applies to every later step
        /// that uses it.
        /// </summary>
        private FilteredElementCollector _cViewPlans;

        public FilteredElementCollector cViewPlans
        {
            get
            {
                return _cViewPlans;
            }

            set
            {
                _cViewPlans = value;
            }
        }

        private Level _lowLevel;

        public Level lowLevel
        {
            get
            {
                return _lowLevel;
            }

            set
            {
                _lowLevel = value;
            }
        }

        private AreaScheme _gas;

        public AreaScheme gas
        {
            get
            {
                return _gas;
            }

            set
            {
                _gas = value;
            }
        }

        private SchemaDto _schemMasterSetView;

        public SchemaDto schemMasterSetView
        {
            get
            {
                return _schemMasterSetView;
            }

            set
            {
                _schemMasterSetView = value;
            }
        }

        private SchemaDto _schemMasterSetData;

        public SchemaDto schemMasterSetData
        {
            get
            {
                return _schemMasterSetData;
            }

            set
            {
                _schemMasterSetData = value;
            }
        }

        private FilteredElementCollector _cRevitLinkTypes;

        /// <summary>
        /// Shares the behaviour of cViewPlans: further filtering changes this collector for all
        /// holders.
        /// </summary>
        public FilteredElementCollector cRevitLinkTypes
        {
            get
            {
                return _cRevitLinkTypes;
            }

            set
            {
                _cRevitLinkTypes = value;
            }
        }

        private Element _pinfo;

        /// <summary>
        /// Typed as Element, so subclass members need a cast.
        /// </summary>
        public Element pinfo
        {
            get
            {
                return _pinfo;
            }

            set
            {
                _pinfo = value;
            }
        }

        private SchemaDto _schemMapping;

        public SchemaDto schemMapping
        {
            get
            {
                return _schemMapping;
            }

            set
            {
                _schemMapping = value;
            }
        }

        /// <summary>
        /// These counters are only stored here; raising them is up to the code that assigns them.
        /// </summary>
        private int _NumSelected;

        public int NumSelected
        {
            get
            {
                return _NumSelected;
            }

            set
            {
                _NumSelected = value;
            }
        }

        private int _NumViewsCreated;

        public int NumViewsCreated
        {
            get
            {
                return _NumViewsCreated;
            }

            set
            {
                _NumViewsCreated = value;
            }
        }
    }
}
