using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;

namespace GarbeRen.Revit
{
    public partial class ExtApp : IExternalApplication
    {
        /// <summary>
        /// Reports busy to the updater only while GarbeRenAvailable.IsSIP is set.
        /// </summary>
        public object IsActionRunning()
        {
            // Returns a boxed bool because the signature is object.
            return GarbeRenAvailable.IsSIP ? (object) true : false;
        }
    }
}
