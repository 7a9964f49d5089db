/*
 * Holds the inputs for one solve of one Revit document: a document name plus lists of scope box
 * options, two groups of plan views, element ids and several kinds of option objects. It is a
 * plain container with no behaviour. The full constructor stores the caller's objects directly,
 * and the parameterless one starts everything empty.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.Revit.Models
{
    public class SolveItems
    {
        public string DocumentName { get; set; }
        public List<ScopeBoxOpt> ScopeBoxOpts { get; set; }
        public List<ViewPlan> Extdimviews { get; set; }
        public List<ViewPlan> Intdimviews { get; set; }
        public List<ElementId> DeletedElements { get; set; }
        public List<BatchPropertyOpt> BatchPropertyOptions { get; set; }
        public List<TextOpt> TextOptions { get; set; }
        public List<PropertyOpt> PropertyOptions { get; set; }
        public List<ObjectOpt> ObjectOptions { get; set; }
        public List<TransformOpt> TransformOptions { get; set; }

        /// <summary>
        /// The ref modifiers are only read, never assigned through. Callers must pass assignable
        /// variables, but those variables are left unchanged. Each property ends up pointing at the
        /// same list instance the caller holds, so later edits through either reference are seen by
        /// both. Null arguments are stored as null.
        /// </summary>
        public SolveItems(
            ref string documentName,
            ref List<ScopeBoxOpt> scopeBoxOpts,
            ref List<ViewPlan> extdimviews,
            ref List<ViewPlan> intdimviews,
            ref List<ElementId> deletedElements,
            ref List<BatchPropertyOpt> batchPropertyOptions,
            ref List<TextOpt> textOptions,
            ref List<PropertyOpt> propertyOptions,
            ref List<ObjectOpt> objectOptions,
            ref List<TransformOpt> transformOptions)
        {
            DocumentName = documentName;
            ScopeBoxOpts = scopeBoxOpts;
            Extdimviews = extdimviews;
            Intdimviews = intdimviews;
            DeletedElements = deletedElements;
            BatchPropertyOptions = batchPropertyOptions;
            TextOptions = textOptions;
            PropertyOptions = propertyOptions;
            ObjectOptions = objectOptions;
            TransformOptions = transformOptions;
        }

        /// <summary>
        /// Every list starts as a new, empty, non-null instance, so callers can add to or loop over
        /// any of them without null checks.
        /// </summary>
        public SolveItems()
        {
            DocumentName = "";
            ScopeBoxOpts = new List<ScopeBoxOpt>();
            Extdimviews = new List<ViewPlan>();
            Intdimviews = new List<ViewPlan>();
            DeletedElements = new List<ElementId>();
            BatchPropertyOptions = new List<BatchPropertyOpt>();
            TextOptions = new List<TextOpt>();
            PropertyOptions = new List<PropertyOpt>();
            ObjectOptions = new List<ObjectOpt>();
            TransformOptions = new List<TransformOpt>();
        }
    }
}
