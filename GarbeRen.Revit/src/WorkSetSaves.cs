/*
 * Records each element's WorksetId when it joins the list, so that ResetWorkSetId can later write
 * that first-seen workset back through the element's workset parameter inside a sub-transaction. A
 * separate static slot holds one workset id for callers to save and read back.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

public class WorkSetSaves
{
    public List<Element> ListOfElems;
    /// <summary>
    /// Static: shared by all instances; each save replaces the last.
    /// </summary>
    private static WorksetId StartingWorksetID;

    /// <summary>
    /// Keyed by element Id, and only the first value per Id is stored, so re-adding an element
    /// never replaces the workset it had when first added.
    /// </summary>
    private readonly Dictionary<ElementId, WorksetId> savedWorksets = new Dictionary<ElementId, WorksetId>();

    public WorkSetSaves()
    {
        ListOfElems = new List<Element>();
    }

    public WorkSetSaves(List<Element> loe)
    {
        ListOfElems = loe;
        // A null list is walked as empty, while ListOfElems is still set to it.
        foreach (var e in loe ?? new List<Element>())
        {
            if (e != null && !savedWorksets.ContainsKey(e.Id)) savedWorksets[e.Id] = e.WorksetId;
        }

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
        if (elem != null && !savedWorksets.ContainsKey(elem.Id)) savedWorksets[elem.Id] = elem.WorksetId;
    }

    public void ResetWorkSetId(Element elem, Document doc)
    {
        var com = elem;

        using SubTransaction sub = new SubTransaction(doc);

        // Requires an open Transaction on doc, or Start throws.
        sub.Start();

        var workSetIdParm = com.get_Parameter(BuiltInParameter.ELEM_PARTITION_PARAM);
        // Elements without a writable workset parameter are left unchanged, and the
        // sub-transaction still commits.
        if (workSetIdParm != null && !workSetIdParm.IsReadOnly)
        {
            // Matched by Id; throws if elem was never added.
            Element known = ListOfElems.Where(x => x.Id == com.Id).First();
            // Entries put into ListOfElems directly, without passing through the dictionary, fall
            // back to the WorksetId the list entry reports now.
            WorksetId savedId = savedWorksets.TryGetValue(known.Id, out var w) ? w : known.WorksetId;
            workSetIdParm.Set(savedId.IntegerValue);
        }

        sub.Commit();
    }
}
