/*
 * Empty view model with only a parameterless constructor and no state.
 */
namespace GarbeRen.Revit.ViewModels
{
    public class SolveInPlacePartialViewModel
    {
        public SolveInPlacePartialViewModel()
        {
        }
    }
}
