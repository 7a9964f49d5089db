/*
 * Carries three values together and has no logic: a processed Document, a SolveItems value and a
 * close flag. Until assigned, the references are null and ShouldCloseDocument is false.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit
{
    public class ProcessProjectFileResult
    {
        private Document _ProcessedDocument;

        public Document ProcessedDocument
        {
            get
            {
                return _ProcessedDocument;
            }

            set
            {
                _ProcessedDocument = value;
            }
        }

        private SolveItems _SolveItem;

        public SolveItems SolveItem
        {
            get
            {
                return _SolveItem;
            }

            set
            {
                _SolveItem = value;
            }
        }

        /// <summary>
        /// Defaults to false until a caller sets it.
        /// </summary>
        private bool _ShouldCloseDocument;

        public bool ShouldCloseDocument
        {
            get
            {
                return _ShouldCloseDocument;
            }

            set
            {
                _ShouldCloseDocument = value;
            }
        }
    }
}
