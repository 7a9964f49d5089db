/*
 * Holds the outcome of processing one project file: the document that was processed, a SolveItems
 * value, and a flag telling the caller whether to close that document. There is no validation, so
 * the values start as null, the type default and false until assigned.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class ProcessProjectFileResult
    {
        private Document _ProcessedDocument;

        private SolveItems _SolveItem;

        private bool _ShouldCloseDocument;

        public ProcessProjectFileResult()
        {
        }

        public Document ProcessedDocument
        {
            get => _ProcessedDocument;
            set => _ProcessedDocument = value;
        }

        public SolveItems SolveItem
        {
            get => _SolveItem;
            set => _SolveItem = value;
        }

        public bool ShouldCloseDocument
        {
            get => _ShouldCloseDocument;
            set => _ShouldCloseDocument = value;
        }
    }
}
