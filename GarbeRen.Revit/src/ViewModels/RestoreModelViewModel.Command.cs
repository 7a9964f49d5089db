namespace GarbeRen.Revit.ViewModels
{
    public partial class RestoreModelViewModel
    {
        /// <summary>Backs RestoreModelCommand, which is made on its first read.</summary>
        private System.Windows.Input.ICommand _restoreModelCommand;
    }
}
