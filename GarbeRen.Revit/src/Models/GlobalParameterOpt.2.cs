/*
 * Collects value conditions for one global parameter element, held in Elem, together with the
 * currently selected condition.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class GlobalParameterOpt : ObjectOptBase
    {
        public static DependencyProperty ConditionsProperty =
                DependencyProperty.Register(
                    "Conditions",
                    typeof(ObservableCollection<GlobalParameterOptCond>),
                    typeof(GlobalParameterOpt));

        public ObservableCollection<GlobalParameterOptCond> Conditions
        {
            get { return (ObservableCollection<GlobalParameterOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }

        public static readonly DependencyProperty SelCondProperty =
            DependencyProperty.Register(
                "SelCond",
                typeof(GlobalParameterOptCond),
                typeof(GlobalParameterOpt));

        /// <summary>
        /// Not set by this class, so it stays null until assigned.
        /// </summary>
        public GlobalParameterOptCond SelCond
        {
            get { return (GlobalParameterOptCond)GetValue(SelCondProperty); }
            set { SetValue(SelCondProperty, value); }
        }

        /// <summary>
        /// GlobalParameterOptCond casts Elem to GlobalParameter when formatting a value, so Elem
        /// needs to hold one before conditions get non-empty values. Conditions starts empty.
        /// </summary>
        public GlobalParameterOpt(Element _elem = null)
        {
            Elem = _elem;
            Conditions = new ObservableCollection<GlobalParameterOptCond>();
        }

    }
}
