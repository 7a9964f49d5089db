/*
 * Declares a view model class that holds no state and has only a parameterless constructor.
 */
namespace GarbeRen.Revit.ViewModels
{
    public class SolveInPlacePartialViewModel
    {
        public SolveInPlacePartialViewModel() { }
    }
}
