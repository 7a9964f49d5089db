/*
 * Records a view's id, name, type name and origin coordinates at construction, and keeps the View
 * object itself. The copied values do not follow later changes to the view, while ViewObject still
 * refers to the view element.
 */
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit
{
    public class ViewItem
    {
        private ElementId _ViewId;

        public ElementId ViewId
        {
            get
            {
                return _ViewId;
            }

            set
            {
                _ViewId = value;
            }
        }

        private string _ViewName;

        public string ViewName
        {
            get
            {
                return _ViewName;
            }

            set
            {
                _ViewName = value;
            }
        }

        private View _ViewObject;

        public View ViewObject
        {
            get
            {
                return _ViewObject;
            }

            set
            {
                _ViewObject = value;
            }
        }

        private string _ViewType;

        public string ViewType
        {
            get
            {
                return _ViewType;
            }

            set
            {
                _ViewType = value;
            }
        }

        /// <summary>
        /// The origin is kept as three separate doubles rather than one XYZ, in Revit's internal
        /// units of feet.
        /// </summary>
        private double _ViewOriginalXLocation;

        public double ViewOriginalXLocation
        {
            get
            {
                return _ViewOriginalXLocation;
            }

            set
            {
                _ViewOriginalXLocation = value;
            }
        }

        private double _ViewOriginalYLocation;

        public double ViewOriginalYLocation
        {
            get
            {
                return _ViewOriginalYLocation;
            }

            set
            {
                _ViewOriginalYLocation = value;
            }
        }

        private double _ViewOriginalZLocation;

        public double ViewOriginalZLocation
        {
            get
            {
                return _ViewOriginalZLocation;
            }

            set
            {
                _ViewOriginalZLocation = value;
            }
        }

        public ViewItem(View view)
        {
            // Every value is read from the same view at one moment, so the fields describe a
            // single consistent state.
            ViewId = view.Id;
            ViewName = view.Name;
            ViewObject = view;
            // The enum is stored as its name text, e.g. ViewType.FloorPlan becomes "FloorPlan", so
            // comparisons must use that text.
            ViewType = view.ViewType.ToString();
            // Origin is read once per coordinate, and each of the three lines reads the property
            // from the view again.
            ViewOriginalXLocation = view.Origin.X;
            ViewOriginalYLocation = view.Origin.Y;
            ViewOriginalZLocation = view.Origin.Z;
        }
    }
}
