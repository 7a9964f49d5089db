/*
 * Plain data holder for a unit name and a unit path, exposed through pass-through properties over
 * private fields. It also has two public double fields, FarthestLeft and FarthestRight, which have
 * no logic attached.
 */
using System.Diagnostics;

namespace GarbeRen.Revit.Models
{
    public class MultiFamilyUnit
    {

        /// <summary>
        /// Hidden from the debugger's variable windows, so each value shows once, under its
        /// property.
        /// </summary>
        [DebuggerBrowsableAttribute(DebuggerBrowsableState.Never)]
        private string _UnitName;

        [DebuggerBrowsableAttribute(DebuggerBrowsableState.Never)]
        private string _UnitPath;

        public double FarthestLeft;
        public double FarthestRight;

        public string UnitName
        {
            get
            {
                return _UnitName;
            }

            set
            {
                _UnitName = value;
            }
        }

        public string UnitPath
        {
            get
            {
                return _UnitPath;
            }

            set
            {
                _UnitPath = value;
            }
        }
    }
}
