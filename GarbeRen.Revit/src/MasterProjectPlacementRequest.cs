/*
 * Groups a Revit Document, a setup dialog, a placement mode, text codes, an element id, two
 * reference planes and several lists into one mutable object with no logic or validation, so each
 * property keeps its default until a caller assigns it.
 */
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Logging;
using GarbeRen.Revit.Connectors;

namespace GarbeRen.Revit
{
    // ── Placement request ─────────────────────────────────────────────────────
    // Consolidates the inputs needed for master scope box placement.
    internal class MasterProjectPlacementRequest
    {
        public Document                  Doc                 { get; set; }
        public MasterProjectSetupDialog  SetupDialog         { get; set; }
        public MasterProjectPlacementMode Mode               { get; set; }
        public string                    RuleCode            { get; set; }
        public string                    DisplayName         { get; set; }
        /// <summary>
        /// Nothing initialises this id, so it starts as null rather than
        /// ElementId.InvalidElementId.
        /// </summary>
        public ElementId                 ExistingScopeBoxId  { get; set; }
        public ReferencePlane            XToPlane            { get; set; }
        public ReferencePlane            YToPlane            { get; set; }

        // Boundary pipeline
        public List<XYZ>        BoundaryPoints       { get; set; }
        /// <summary>
        /// None of these lists is created here, so each is null until assigned and adding to it
        /// first would throw.
        /// </summary>
        public List<ElementId>  SelectedBoundaryIds  { get; set; }
        public List<ElementId>  CollectedIds         { get; set; }
        public List<string>     OptSelCodes          { get; set; }
    }
}
