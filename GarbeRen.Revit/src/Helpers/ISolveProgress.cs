namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// A solve progress window or view model that SolveHandler updates after each finished step:
    /// it advances CurrentValue, sets ElapsedTime from StartTime and calls WakeUp to refresh.
    /// </summary>
    public interface ISolveProgress
    {
        int CurrentValue { get; set; }
        DateTime StartTime { get; }
        TimeSpan ElapsedTime { get; set; }
        void WakeUp();
    }
}
