using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using OperationCanceledException = Autodesk.Revit.Exceptions.OperationCanceledException;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Contains methods for prompting the user to select items which acquires object references in an easy to use format.
    /// </summary>
    public sealed class UserInput
    {
        /// <summary>
        /// Returns null when the pick is cancelled or fails, so callers must null-check. When
        /// IncludePreSel is set, the current selection is offered as preselected references to the
        /// picker.
        /// </summary>
        public static List<Element>? SelectElems(UIDocument uidoc, ISelectionFilter selFilter, string prompt, bool IncludePreSel)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElems)}");

            Autodesk.Revit.DB.Document doc = uidoc.Document;
            var elements = new List<Element>();
            var preSelRefs = new List<Reference>();

            if (IncludePreSel)
                foreach (var elementId in uidoc.Selection.GetElementIds())
                {
                    var oElem = doc.GetElement(elementId);
                    // Elements with no bounding box in the active view are left out of the
                    // preselection and are never passed to PickObjects.
                    if (oElem.get_BoundingBox(doc.ActiveView) is null)
                        continue;
                    preSelRefs.Add(new Reference(oElem));
                }

            IList<Reference> selection = new List<Reference>();
            try
            {
                // The final selection comes only from PickObjects. Preselected items the user
                // deselects during the pick are dropped.
                selection = uidoc.Selection.PickObjects(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilter, prompt, preSelRefs);
            }
            catch (Exception ex)
            {
                // A user cancel raises OperationCanceledException and is not logged. Any other
                // failure is logged as a warning, and both cases return null.
                if (ex as OperationCanceledException is null) Logger.LogWarning(ex);
                return null;
            }

            foreach (Reference refer in selection)
            {
                var revitElem = doc.GetElement(refer);
                elements.Add(revitElem);
            }

            return elements;
        }

        /// <summary>
        /// Prompts a user to select a single item based on the given filter.
        /// </summary>
        /// <param name="uidoc">Current UI Document</param>
        /// <param name="selFilter">Filter method that determines which items a user is allowed to select.</param>
        /// <param name="prompt">The user facing message that appears when the command line is opened asking them to select a item.</param>
        /// <returns>The object that the user selected - which has passed the filter's logical checks.</returns>
        public static List<Element>? SelectElem(UIDocument uidoc, ISelectionFilter selFilter, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElem)}");

            Autodesk.Revit.DB.Document doc = uidoc.Document;
            var elements = new List<Element>();
            var preSelRef = new List<Reference>();

            Reference selection;
            try
            {
                // A cancel exits through the catch block. On success, the result always holds
                // exactly one element.
                selection = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilter, prompt);
            }
            catch (Exception ex)
            {
                if (ex as OperationCanceledException is null) Logger.LogWarning(ex);
                return null;
            }

            var revitElem = doc.GetElement(selection);
            elements.Add(revitElem);
            return elements;
        }

        /// <summary>
        /// Returns the raw Reference so callers can keep subelement or geometry context. Returns
        /// null when the pick is cancelled or fails.
        /// </summary>
        public static Reference? SelectElemRef(UIDocument uidoc, ISelectionFilter selFilter, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(SelectElemRef)}");

            try
            {
                return uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilter, prompt);
            }
            catch (Exception ex)
            {
                if (ex as OperationCanceledException is null) Logger.LogWarning(ex);
                return null;
            }
        }

        /// <summary>
        /// Prompts user to select a point in the Revit Model or on an an Annotation (i.e. object that uses x or [x,y] coordinates)
        /// </summary>
        /// <param name="uidoc">Current UI Document</param>
        /// <param name="prompt">The user facing message that appears when the command line is opened asking them to select a item.</param>
        /// <returns>The X,Y,Z location of the users selection.</returns>
        public static XYZ? PickPoint(UIDocument uidoc, string prompt)
        {
            Logger.LogDebug($"{nameof(UserInput)}.{nameof(PickPoint)}");

            Autodesk.Revit.DB.Document doc = uidoc.Document;
            XYZ point;
            try
            {
                // The point lies on the active view's work plane. A cancel yields null instead of
                // a point.
                point = uidoc.Selection.PickPoint(prompt);
            }
            catch (Exception ex)
            {
                if (ex as OperationCanceledException is null) Logger.LogWarning(ex);
                return null;
            }

            return point;
        }
    }
}
