/*
 * Records the WorksetId each element had when it was first registered, and later writes that id
 * back through the element's workset parameter inside a SubTransaction. Elements are registered
 * through the list constructor or AddWorkSetIDs. ResetWorkSetId then finds the element by Id in
 * ListOfElems and uses the saved id ahead of its current one. A separate static slot holds one
 * WorksetId shared by all instances.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Keeps each added Element with the WorksetId it had when added, so its original workset can be
    /// restored later.
    /// </summary>
    public class WorkSetSaves
    {
        public List<Element> ListOfElems;

        private readonly Dictionary<ElementId, WorksetId> savedWorksetIds = new Dictionary<ElementId, WorksetId>();

        private void SaveElemWorksetId(Element e)
        {
            // Only the first id seen per element is kept, so re-adding an element after it has
            // moved keeps its original workset.
            if (e != null && !savedWorksetIds.ContainsKey(e.Id))
                savedWorksetIds[e.Id] = e.WorksetId;
        }

        /// <summary>
        /// Static, so every instance shares it; it keeps its default value until
        /// SaveActiveWorksetId is called.
        /// </summary>
        private static WorksetId StartingWorksetID;

        public WorkSetSaves()
        {
            ListOfElems = new List<Element>();
        }

        public WorkSetSaves(List<Element> loe)
        {
            // The caller's list reference is stored, so later additions also change that list.
            ListOfElems = loe;
            if (loe != null)
                loe.ForEach(SaveElemWorksetId);
        }

        public static void SaveActiveWorksetId(WorksetId worksetId)
        {
            StartingWorksetID = worksetId;
        }

        public static WorksetId GetSavedWorksetId()
        {
            return StartingWorksetID;
        }

        public void AddWorkSetIDs(Element elem)
        {
            ListOfElems.Add(elem);
            SaveElemWorksetId(elem);
        }

        public void ResetWorkSetId(Element elem, Document doc)
        {
            using (SubTransaction st = new SubTransaction(doc))
            {
                st.Start();
                Parameter p = elem.get_Parameter(BuiltInParameter.ELEM_PARTITION_PARAM);
                if (p != null && !p.IsReadOnly)
                {
                    // First throws if no element with this Id was added to ListOfElems.
                    Element oldElem = ListOfElems.Where(x => x.Id == elem.Id).First();
                    WorksetId oldId;
                    // Without a saved entry, the listed element's current WorksetId is used.
                    if (!savedWorksetIds.TryGetValue(oldElem.Id, out oldId))
                        oldId = oldElem.WorksetId;
                    p.Set(oldId.IntegerValue);
                }
                st.Commit();
            }          
        }


    }
}
