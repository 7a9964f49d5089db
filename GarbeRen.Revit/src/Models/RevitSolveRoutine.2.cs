/*
 * Describes one routine to run around a solve, such as a Dynamo script or a macro, with its phase,
 * sort order, path, rule text, enabled flag and identifier, all as bindable dependency properties.
 * Changing the routine type clears the path through a property-changed callback, so a path chosen
 * for one kind of routine is not kept for another. The two constructors differ in where the
 * identifier comes from: the parameterless one makes a new GUID string, while the other takes one
 * supplied by the caller.
 */
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class RevitSolveRoutine : DependencyObject
{
    /// <summary>
    /// Both enums start at 1, so a stored value of 0 matches no named member.
    /// </summary>
    public enum SolveRoutinePhase
    {
        PreSolve = 1,
        PostSolve_PreMirror,
        PostSolve_PostMirror
    }

    public enum SolveRoutineType
    {
        DynamoScript = 1,
        DocumentMacro,
        ApplicationMacro
    }

    public static DependencyProperty SortOrderProperty =
        DependencyProperty.Register("SortOrder", typeof(double), typeof(RevitSolveRoutine));

    public static DependencyProperty SolvePhaseProperty =
        DependencyProperty.Register("SolvePhase", typeof(SolveRoutinePhase),
            typeof(RevitSolveRoutine));

    /// <summary>
    /// Only this property carries a change callback; setting RoutineType to a value different from
    /// the current one runs OnRoutineTypePropertyChanged.
    /// </summary>
    public static DependencyProperty RoutineTypeProperty =
        DependencyProperty.Register("RoutineType", typeof(SolveRoutineType), typeof(RevitSolveRoutine),
            new FrameworkPropertyMetadata(OnRoutineTypePropertyChanged));

    public static DependencyProperty RoutinePathProperty =
        DependencyProperty.Register("RoutinePath", typeof(string), typeof(RevitSolveRoutine));

    public static readonly DependencyProperty IsRelativePathProperty =
        DependencyProperty.Register("IsRelativePath", typeof(bool), typeof(RevitSolveRoutine));

    public static DependencyProperty RuleProperty =
        DependencyProperty.Register("Rule", typeof(string), typeof(RevitSolveRoutine));

    public static DependencyProperty IsEnabledProperty =
        DependencyProperty.Register("IsEnabled", typeof(bool), typeof(RevitSolveRoutine));

    public static DependencyProperty GUIDProperty =
        DependencyProperty.Register("GUID", typeof(string), typeof(RevitSolveRoutine));

    public double SortOrder
    {
        get { return Conversions.ToDouble(GetValue(SortOrderProperty)); }
        set { SetValue(SortOrderProperty, value); }
    }

    public SolveRoutinePhase SolvePhase
    {
        // Stored enum values are read back through an integer conversion and then cast.
        get { return (SolveRoutinePhase)Conversions.ToInteger(GetValue(SolvePhaseProperty)); }
        set { SetValue(SolvePhaseProperty, value); }
    }

    public SolveRoutineType RoutineType
    {
        get { return (SolveRoutineType)Conversions.ToInteger(GetValue(RoutineTypeProperty)); }
        set { SetValue(RoutineTypeProperty, value); }
    }

    /// <summary>
    /// Any change of type empties RoutinePath, whatever the old or new type.
    /// </summary>
    private static void OnRoutineTypePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        var solveRoutine = (RevitSolveRoutine)d;

        solveRoutine.RoutinePath = "";
    }

    public string RoutinePath
    {
        get { return Conversions.ToString(GetValue(RoutinePathProperty)); }
        set { SetValue(RoutinePathProperty, value); }
    }

    public bool IsRelativePath
    {
        get { return Conversions.ToBoolean(GetValue(IsRelativePathProperty)); }
        set { SetValue(IsRelativePathProperty, value); }
    }

    public string Rule
    {
        get { return Conversions.ToString(GetValue(RuleProperty)); }
        set { SetValue(RuleProperty, value); }
    }

    public bool IsEnabled
    {
        get { return Conversions.ToBoolean(GetValue(IsEnabledProperty)); }
        set { SetValue(IsEnabledProperty, value); }
    }

    public string GUID
    {
        get { return Conversions.ToString(GetValue(GUIDProperty)); }
        set { SetValue(GUIDProperty, value); }
    }

    /// <summary>
    /// Setting RoutineType to DynamoScript changes it from its unset value of 0, so the callback
    /// clears RoutinePath before it is set to empty here; SortOrder and IsRelativePath are left
    /// unset.
    /// </summary>
    public RevitSolveRoutine()
    {
        SolvePhase = SolveRoutinePhase.PostSolve_PostMirror;
        RoutineType = SolveRoutineType.DynamoScript;
        RoutinePath = "";
        Rule = "";
        IsEnabled = true;
        GUID = System.Guid.NewGuid().ToString();
    }

    /// <summary>
    /// RoutineType must be assigned before RoutinePath: the type's change callback clears the path,
    /// so the reverse order would lose _path.
    /// </summary>
    public RevitSolveRoutine(double _sort, SolveRoutinePhase _phs, SolveRoutineType _type, string _path,
        string rl, bool _enabled, string id)
    {
        SortOrder = _sort;
        SolvePhase = _phs;
        RoutineType = _type;
        RoutinePath = _path;
        Rule = rl;
        IsEnabled = _enabled;
        GUID = id;
    }
}
