using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

public class WorkSetSaves
{
    public List<Element> ListOfElems;
    /// <summary>
    /// Static: shared by all instances; each save replaces the last.
    /// </summary>
    private static WorksetId StartingWorksetID;

    public WorkSetSaves()
    {
        ListOfElems = new List<Element>();
    }

    public WorkSetSaves(List<Element> loe)
    {
        ListOfElems = loe;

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
    }

    public void ResetWorkSetId(Element elem, Document doc)
    {
        var com = elem;

        using SubTransaction sub = new SubTransaction(doc);

        // Requires an open Transaction on doc, or Start throws.
        sub.Start();

        var workSetIdParm = com.get_Parameter(BuiltInParameter.ELEM_PARTITION_PARAM);
        if (workSetIdParm != null && !workSetIdParm.IsReadOnly)
        {
            // Matched by Id; throws if elem was never added.
            Element known = ListOfElems.Where(x => x.Id == com.Id).First();
            workSetIdParm.Set(known.WorksetId.IntegerValue);
        }

        sub.Commit();
    }
}
