/*
 * Holds one configured solve routine as bindable dependency properties: the phase it runs in,
 * whether it is a Dynamo script or a macro, its path, a rule, an enabled flag, a sort key and an
 * identifier string. Only RoutineType has a change callback. That callback empties RoutinePath, so
 * the order of assignments in the constructors matters.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Represents a Revit solve routine with configurable execution phase, type, path, and conditional rule.
    /// </summary>
    public class RevitSolveRoutine : DependencyObject
    {
        /// <summary>
        /// Neither the parameterless constructor nor any other code here sets this, so a new
        /// default routine sorts as 0.
        /// </summary>
        public static DependencyProperty SortOrderProperty = DependencyProperty.Register("SortOrder", typeof(double), typeof(RevitSolveRoutine));
        public double SortOrder
        {
            get => Conversions.ToDouble(GetValue(SortOrderProperty));
            set => SetValue(SortOrderProperty, value);
        }

        /// <summary>
        /// The numbering starts at 1, so the unset enum value of 0 is not a named member. Both
        /// constructors assign a phase.
        /// </summary>
        public enum SolveRoutinePhase
        {
            PreSolve = 1,
            PostSolve_PreMirror = 2,
            PostSolve_PostMirror = 3
        }
        public static DependencyProperty SolvePhaseProperty = DependencyProperty.Register("SolvePhase", typeof(SolveRoutinePhase), typeof(RevitSolveRoutine));
        public SolveRoutinePhase SolvePhase
        {
            get => (SolveRoutinePhase)Conversions.ToInteger(GetValue(SolvePhaseProperty));
            set => SetValue(SolvePhaseProperty, value);
        }

        public enum SolveRoutineType
        {
            DynamoScript = 1,
            DocumentMacro = 2,
            ApplicationMacro = 3
        }
        /// <summary>
        /// The metadata attaches OnRoutineTypePropertyChanged. WPF calls it only when the stored
        /// value actually changes.
        /// </summary>
        public static DependencyProperty RoutineTypeProperty = DependencyProperty.Register(
            "RoutineType", typeof(SolveRoutineType), typeof(RevitSolveRoutine),
            new FrameworkPropertyMetadata(OnRoutineTypePropertyChanged)
        );
        public SolveRoutineType RoutineType
        {
            get => (SolveRoutineType)Conversions.ToInteger(GetValue(RoutineTypeProperty));
            set => SetValue(RoutineTypeProperty, value);
        }

        /// <summary>
        /// Runs after the new type is stored. A path that is already set does not carry over to a
        /// different routine type.
        /// </summary>
        private static void OnRoutineTypePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            RevitSolveRoutine itemsControl = (RevitSolveRoutine)d;

            itemsControl.RoutinePath = ""; // Clear out the path if changing to a different type
        }


        public static DependencyProperty RoutinePathProperty = DependencyProperty.Register("RoutinePath", typeof(string), typeof(RevitSolveRoutine));
        public string RoutinePath
        {
            get => Conversions.ToString(GetValue(RoutinePathProperty));
            set => SetValue(RoutinePathProperty, value);
        }

        /// <summary>
        /// No constructor sets this, so it starts as false.
        /// </summary>
        public static readonly DependencyProperty IsRelativePathProperty =
            DependencyProperty.Register("IsRelativePath", typeof(bool), typeof(RevitSolveRoutine));
        public bool IsRelativePath
        {
            get => Conversions.ToBoolean(GetValue(IsRelativePathProperty));
            set => SetValue(IsRelativePathProperty, value);
        }

        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(RevitSolveRoutine));
        public string Rule
        {
            get => Conversions.ToString(GetValue(RuleProperty));
            set => SetValue(RuleProperty, value);
        }

        public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(RevitSolveRoutine));
        public bool IsEnabled
        {
            get => Conversions.ToBoolean(GetValue(IsEnabledProperty));
            set => SetValue(IsEnabledProperty, value);
        }

        public static DependencyProperty GUIDProperty = DependencyProperty.Register("GUID", typeof(string), typeof(RevitSolveRoutine));
        public string GUID
        {
            get => Conversions.ToString(GetValue(GUIDProperty));
            set => SetValue(GUIDProperty, value);
        }

        /// <summary>
        /// Setting RoutineType from its unset 0 to DynamoScript fires the callback, which clears
        /// the path before it is cleared again explicitly. Each instance gets a newly generated
        /// GUID string.
        /// </summary>
        public RevitSolveRoutine()
        {
            SolvePhase = SolveRoutinePhase.PostSolve_PostMirror;
            RoutineType = SolveRoutineType.DynamoScript;
            RoutinePath = "";
            Rule = "";
            IsEnabled = true;
            GUID = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// The id is stored as given, with no check that it is a GUID.
        /// </summary>
        public RevitSolveRoutine(double _sort, SolveRoutinePhase _phs, SolveRoutineType _type, string _path, string rl, bool _enabled, string id)
        {
            SortOrder = _sort;
            SolvePhase = _phs;
            // This must stay before the RoutinePath assignment. If the type were assigned
            // afterwards, the callback would erase _path whenever the type differs from the
            // current value.
            RoutineType = _type;
            RoutinePath = _path;
            Rule = rl;
            IsEnabled = _enabled;
            GUID = id;
        }
    }
}
