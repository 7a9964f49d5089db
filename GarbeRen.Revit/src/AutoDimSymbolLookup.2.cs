/*
 * Finds the Revit family named "AutoDim(GarbeRen)" in a document and picks which of its types
 * serve as the wall and opening symbols, based on their integer "Wall" and "Opening" parameters.
 * The holder that comes back has a null property for each role the family does not supply. Nothing
 * is cached, so each call scans the document's families again.
 */
using System;
using System.Linq;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public class AutoDimSymbols
    {
        private FamilySymbol _Wall;
        private FamilySymbol _Opening;

        public FamilySymbol Wall
        {
            get { return _Wall; }
            set { _Wall = value; }
        }

        public FamilySymbol Opening
        {
            get { return _Opening; }
            set { _Opening = value; }
        }
    }

    public class AutoDimSymbolLookup
    {
        public AutoDimSymbolLookup()
        {
        }

        public static AutoDimSymbols FindAutoDimSymbols(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", (object)nameof(AutoDimSymbolLookup), (object)nameof(FindAutoDimSymbols)), null);
            AutoDimSymbols result;
            AutoDimSymbols autoDimSymbols = new AutoDimSymbols();
            // Passing false to CompareString makes the name match case-sensitive, and
            // FirstOrDefault takes the first matching family.
            Family family1 = new FilteredElementCollector(doc).OfClass(typeof(Family)).Cast<Family>().FirstOrDefault<Family>((Func<Family, bool>)(f => Operators.CompareString(f.Name, "AutoDim(GarbeRen)", false) == 0));
            if (family1 == null)
            {
                result = autoDimSymbols;
            }
            else
            {
                // When several types set the same flag, the last one enumerated wins, and one type
                // can fill both roles.
                foreach (ElementId eid in family1.GetFamilySymbolIds())
                {
                    if (doc.GetElement(eid) is FamilySymbol elem)
                    {
                        Parameter param1 = elem.LookupParameter("Wall");
                        Parameter param2 = elem.LookupParameter("Opening");
                        // A missing parameter or a value of zero or less leaves the property
                        // unchanged.
                        if (param1 != null && param1.AsInteger() > 0)
                        {
                            autoDimSymbols.Wall = elem;
                        }
                        if (param2 != null && param2.AsInteger() > 0)
                        {
                            autoDimSymbols.Opening = elem;
                        }
                    }
                }
                result = autoDimSymbols;
            }
            return result;
        }
    }
}
