using System;
using System.Collections.Generic;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using OperationCanceledException = Autodesk.Revit.Exceptions.OperationCanceledException;


namespace GarbeRen.Revit
{
    /// <summary>
    /// All pickers here return null when the user presses Esc or the pick fails, so callers must
    /// check for null before using the result.
    /// </summary>
    public static class UserInput
    {
        /// <summary>
        /// Prompt the user with a Selection Filter and return a user's selection.
        /// </summary>
        /// <param name="uidoc">A UIDocument</param>
        /// <param name="selFilter">Autodesk.Revit.UI.Selection.ISelectionFilter</param>
        /// <param name="prompt">A string of the verbage prompt for the user.</param>
        /// <param name="IncludePreSel">If we wanted to incude elements that may have already been selected, we should pass True</param>
        /// <returns>
        /// A list including the element(s) the user selected
        /// </returns>
        public static List<Element> SelectElems(UIDocument uidoc, ISelectionFilter selFilter, string prompt, bool IncludePreSel)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElems)}");

            // Get the document
            var doc = uidoc.Document;

            var selElems = new List<Element>() { };        

            // if you want to include elements that may have already been selected, you want to include them in the selRefs Prompt
            List<Reference> preSelRefs = new List<Reference>() { };
            if (IncludePreSel)
            {
                // we want to let the user include elems already selected
                foreach(ElementId eleId in uidoc.Selection.GetElementIds())
                {
                    Element eleTmp = doc.GetElement(eleId);
                    // Preselected elements with no bounding box in the active view are left out of
                    // the preselection passed to the prompt.
                    if (eleTmp.get_BoundingBox(doc.ActiveView) is null) continue;
                    preSelRefs.Add(new Reference(eleTmp));
                }
            }

            // "PickObject(ObjectType, ISelectionFilter, String)" will throw an exception if the user left-clicks in an empty area, then we want to return nothing
            List<Reference> selRefs = new List<Reference>() { };
            // The preselected references are handed to the prompt, so they start out selected and
            // the user can keep or drop them.
            try
            {
                // Return value is a list of Reference objects
                selRefs = (List<Reference>)uidoc.Selection.PickObjects(ObjectType.Element, selFilter, prompt, preSelRefs);
            }
            catch (Exception ex)
            {
                // Esc raises OperationCanceledException, a normal outcome that is not logged; any
                // other failure is logged as a warning. Both return null, so a caller cannot tell
                // them apart.
                if (ex is not OperationCanceledException)
                {
                    Logger.LogWarning(ex);
                }
                return null;
            }

            // If the user does not escape out of Pick Element... then lets grab the elements selected
            foreach (Reference selRef in selRefs)
            {
                Element selElem = doc.GetElement(selRef);
                selElems.Add(selElem);
            }

            // If the prompt returns no references this is an empty list; null is kept for cancel
            // or failure.
            return selElems;
        }

        /// <summary>
        /// Prompt the user with a Selection Filter, returns the user's selection, but limited to one (1) selection.
        /// </summary>
        /// <param name="uidoc">A UIDocument</param>
        /// <param name="selFilter">Autodesk.Revit.UI.Selection.ISelectionFilter</param>
        /// <param name="prompt">A string of the verbage prompt for the user.</param>
        /// <returns>
        /// A list including the element the user selected. This method does not support preselecting.
        /// </returns>
        public static List<Element> SelectElem(UIDocument uidoc, ISelectionFilter selFilter, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElem)}");

            // Get the document
            var doc = uidoc.Document;

            // Returns a one-element list, the same shape as SelectElems, even though only one pick
            // is allowed.
            var selElems = new List<Element>() { };
            List<Reference> preSelRef = new List<Reference>() { };

            // "PickObject(ObjectType, ISelectionFilter, String)" will throw an exception if the user left-clicks in an empty area, then we want to return nothing
            Reference selRef;
            try
            {
                // Single pick with no preselection; the prompt ends on the first element accepted
                // by the filter.
                selRef = uidoc.Selection.PickObject(ObjectType.Element, selFilter, prompt);
            }
            catch (Exception ex)
            {
                if (ex is not OperationCanceledException)
                {
                    Logger.LogWarning(ex);
                }
                return null;
            }
            
            // If the user does not escape out of Pick Element... then lets grab the element selected
            Element selElem = doc.GetElement(selRef);
            selElems.Add(selElem);

            return selElems;
        }

        /// <summary>
        /// Prompt the user with a Selection Filter and return a user's selection.
        /// </summary>
        /// <param name="uidoc">A UIDocument</param>
        /// <param name="selFilter">Autodesk.Revit.UI.Selection.ISelectionFilter</param>
        /// <param name="prompt">A string of the verbage prompt for the user.</param>
        /// <returns>
        /// An Autodesk.Revit.DB.Reference object of what the user selected.
        /// </returns>
        public static Reference SelectElemRef(UIDocument uidoc, ISelectionFilter selFilter, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElemRef)}");

            // "PickObject(ObjectType, ISelectionFilter, String)" will throw an exception if the user left-clicks in an empty area, then we want to return nothing
            Reference selRef;
            // The Reference is returned as picked, without resolving it to an Element.
            try
            {
                selRef = uidoc.Selection.PickObject(ObjectType.Element, selFilter, prompt);
            }
            catch (Exception ex)
            {
                if (ex is not OperationCanceledException)
                {
                    Logger.LogWarning(ex);
                }
                return null;
            }

            return selRef;
        }


        /// <summary>
        /// Prompt the user to select a single point.
        /// </summary>
        /// <param name="uidoc">A UIDocument</param>
        /// <param name="prompt">A string of the verbage prompt for the user.</param>
        /// <returns>
        /// An Autodesk.Revit.DB.XYZ
        /// </returns>
        public static XYZ PickPoint(UIDocument uidoc, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(PickPoint)}");

            // Get the document
            Document doc = uidoc.Document;

            XYZ pickPt;
            try
            {
                // A failed point pick other than a cancel is logged and also yields null, the same
                // as Esc.
                pickPt = uidoc.Selection.PickPoint(prompt);
            }
            catch (Exception ex)
            {
                if (ex is not OperationCanceledException)
                {
                    Logger.LogWarning(ex);
                }
                return null;
            }

            return pickPt;
        }
    }
}
