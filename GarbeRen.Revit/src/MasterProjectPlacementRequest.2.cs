using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Input contract for the master-project placement run: the document,
    /// the setup dialog, the placement mode and rule, and the planes, points
    /// and element ids the placement is built from.
    /// </summary>
    internal class MasterProjectPlacementRequest
    {
        /// <summary>
        /// The live Revit document that the placement reads and writes.
        /// </summary>
        public Document Doc { get; set; }

        /// <summary>
        /// The dialog this request was built from.
        /// </summary>
        public MasterProjectSetupDialog SetupDialog { get; set; }

        /// <summary>
        /// How this placement is handled — see <see cref="MasterProjectPlacementMode"/>.
        /// </summary>
        public MasterProjectPlacementMode Mode { get; set; }

        /// <summary>
        /// The selected master-project rule code.
        /// </summary>
        public string RuleCode { get; set; }

        /// <summary>
        /// Display name corresponding to <see cref="RuleCode"/>.
        /// </summary>
        public string DisplayName { get; set; }

        /// <summary>
        /// Id of a scope box that already exists for this placement, if any.
        /// </summary>
        public ElementId ExistingScopeBoxId { get; set; }

        /// <summary>
        /// The X reference plane to build the scope box to.
        /// </summary>
        public ReferencePlane XToPlane { get; set; }

        /// <summary>
        /// The Y reference plane to build the scope box to.
        /// </summary>
        public ReferencePlane YToPlane { get; set; }

        /// <summary>
        /// Boundary polygon points, when the boundary is already known.
        /// </summary>
        public List<XYZ> BoundaryPoints { get; set; }

        /// <summary>
        /// Element ids of the selected boundary elements.
        /// </summary>
        public List<ElementId> SelectedBoundaryIds { get; set; }

        /// <summary>
        /// Element ids collected for this placement.
        /// </summary>
        public List<ElementId> CollectedIds { get; set; }

        /// <summary>
        /// The option codes the user selected.
        /// </summary>
        public List<string> OptSelCodes { get; set; }
    }
}
