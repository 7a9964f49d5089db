namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Shows message boxes, so that callers (Logger's message provider, APSTools, the QC option-set
    /// view model) can be given another implementation than the WPF MessageBoxService.
    /// </summary>
    public interface IMessageBoxService
    {
        MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon);
        bool ShowConfirmation(string messageBoxText, string caption, string confirmButtonText);
    }
}
