/*
 * Captures a Revit view's id, name, object reference, view type as text and origin coordinates at
 * the moment of construction. The X, Y and Z values are copied once and do not follow later
 * changes. ViewObject still refers to the view itself.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    public class ViewItem
    {
        private ElementId _ViewId;

        private string _ViewName;

        private View _ViewObject;

        private string _ViewType;

        private double _ViewOriginalXLocation;

        private double _ViewOriginalYLocation;

        private double _ViewOriginalZLocation;

        public ElementId ViewId
        {
            get => _ViewId;
            set => _ViewId = value;
        }

        public string ViewName
        {
            get => _ViewName;
            set => _ViewName = value;
        }

        public View ViewObject
        {
            get => _ViewObject;
            set => _ViewObject = value;
        }

        public string ViewType
        {
            get => _ViewType;
            set => _ViewType = value;
        }

        public double ViewOriginalXLocation
        {
            get => _ViewOriginalXLocation;
            set => _ViewOriginalXLocation = value;
        }

        public double ViewOriginalYLocation
        {
            get => _ViewOriginalYLocation;
            set => _ViewOriginalYLocation = value;
        }

        public double ViewOriginalZLocation
        {
            get => _ViewOriginalZLocation;
            set => _ViewOriginalZLocation = value;
        }

        public ViewItem(View view)
        {
            ViewId = view.Id;
            ViewName = view.Name;
            ViewObject = view;
            // Stores the enum name as text; for example, ViewType.FloorPlan becomes "FloorPlan".
            ViewType = view.ViewType.ToString();
            // Origin is read separately for each coordinate, and each value is a copy taken when
            // the item is built.
            ViewOriginalXLocation = view.Origin.X;
            ViewOriginalYLocation = view.Origin.Y;
            ViewOriginalZLocation = view.Origin.Z;
        }
    }
}
