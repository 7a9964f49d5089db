/*
 * Carries out object-option editor requests on Revit's thread. The editor window sets request and
 * raises the event, and Execute reads the shared editor state on ExtApp.thisApp.EditObjectOpt to
 * refresh labels, save, close, or pick another element. Saving writes the option through
 * OptionTools inside a transaction group and re-reads it as the new OriginalOpt. Saving and
 * picking both redraw option labels in the active view.
 */
namespace GarbeRen.Revit;
public class EditObjectOptHandler : IExternalEventHandler
{
    public EditObjectOptRequest request;

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(EditObjectOptHandler)}.{request.ToString()}");

        // These are read before the try, so a missing active document throws without being logged
        // here and WaitingForRevit stays set.
        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;

        try
        {

            if (request == EditObjectOptRequest.RefreshLabels)
            {
                ObjectOpt EditOpt = ExtApp.thisApp.EditObjectOpt.EditOpt;
                RefreshLabels(doc, EditOpt);
            }
            else if (request == EditObjectOptRequest.Save)
                SaveOption(uidoc);

            else if (request == EditObjectOptRequest.Close)
            {
                ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;
                ExtApp.thisApp.EditObjectOpt.Close();
            }
            else if (request == EditObjectOptRequest.SaveAndClose)
            {
                SaveOption(uidoc);
                ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;
                ExtApp.thisApp.EditObjectOpt.Close();
            }
            else if (request == EditObjectOptRequest.PickAnotherObjectOpt)
            {
                var ed = ExtApp.thisApp.EditObjectOpt;
                bool cancel = false;
                // Only unsaved edits prompt. Valid edits are saved on Yes, while answering No to
                // discarding invalid edits cancels the pick and keeps the current option.
                if (ed.IsDirty)
                {
                    if (ed.IsValid)
                    {
                        if (MessageBox.Show("Save changes to Object Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                            SaveOption(uidoc);
                    }
                    else
                    {
                        if (MessageBox.Show("Discard changes to Object Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                            cancel = true;
                    }
                }
                if (!cancel)
                {
                    // The window is hidden while the user picks in the model and shown again below
                    // whether the pick succeeded or threw, for example when PickObject is
                    // cancelled.
                    ed.Visibility = Visibility.Collapsed;
                    try
                    {
                        ISelectionFilter selFilter = new SelObjectOptionFilter();
                        Reference r = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Object Option");

                        Element elem = doc.GetElement(r);
                        List<ElementId> selIds = [];
                        selIds.Add(elem.Id);
                        uidoc.Selection.SetElementIds(selIds);
                        uidoc.RefreshActiveView();

                        ed.ActiveView = doc.ActiveView;
                        // EditOpt is the working copy and OriginalOpt a second copy read through
                        // EditOpt.Elem; each gets the picked element added to its Elems.
                        ed.EditOpt = OptionTools.GetObjectOption(elem);
                        ed.EditOpt.Elems.Add(elem);

                        ed.OriginalOpt = OptionTools.GetObjectOption(ed.EditOpt.Elem);
                        ed.OriginalOpt.Elems.Add(elem);

                        ed.SelElemCount = ed.EditOpt.Elems.Count;

                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("An error occurred while saving changes to Object Option. The error has been logged for further investigation.");
                        Logger.LogWarning(ex);
                    }
                    ed.Visibility = Visibility.Visible;
                    // Labels are refreshed even after a failed or cancelled pick, using whatever
                    // EditOpt then holds.
                    RefreshLabels(doc, ed.EditOpt);
                }

            }

        }
        catch (Exception ex)
        { Logger.LogCritical($"Error in {nameof(EditObjectOptHandler)}.Execute", ex); }

        // Runs after every request, including ones that threw, so the window stops waiting.
        if (ExtApp.thisApp.EditObjectOpt != null)
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;

    }

    private void SaveOption(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(EditObjectOptHandler)}.{nameof(SaveOption)}");

        Document doc = uidoc.Document;
        ObjectOpt EditOpt = ExtApp.thisApp.EditObjectOpt.EditOpt;

        // Assimilate merges the transactions committed inside the group into one undo entry; if
        // the group fails to start, nothing is saved.
        using (TransactionGroup tg = new TransactionGroup(doc, "Save Object Option"))
        {
            if (tg.Start() != TransactionStatus.Started)
            {
                Logger.LogWarning($"Failed to start transaction group in {nameof(EditObjectOptHandler)}.{nameof(SaveOption)}");
                return;
            }

            // Save Settings
            OptionTools.SaveObjectOptions(doc, EditOpt);

            // Refresh Settings for next round of edits
            ExtApp.thisApp.EditObjectOpt.OriginalOpt = OptionTools.GetObjectOption(EditOpt.Elem);

            // Reselect Objects if not Active View
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
            {
                List<ElementId> selIds = [];
                foreach (Element Elem in EditOpt.Elems)
                    if (Elem.IsValidObject)
                        selIds.Add(Elem.Id);
                uidoc.Selection.SetElementIds(selIds);
                RefreshLabels(doc, EditOpt);
            }

            tg.Assimilate();
        }
    }

    private void RefreshLabels(Document doc, ObjectOpt EditOpt)
    {
        Logger.LogDebug($"{nameof(EditObjectOptHandler)}.{nameof(RefreshLabels)}");

        if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
        {
            string xml = GarbeRenDefaults.GetGarbeRenXML(doc);
            ProjectSettings ps = GarbeRenXml.GetProjectSettings(xml);

            List<ObjectOpt> ObjectOpts = [];
            ObjectOpts.Add(EditOpt);

            // Labels named "ObjectOptionLabel" in the active view are deleted before labels for
            // the single edited option are added, all in one transaction.
            using (Transaction t = new Transaction(doc, "Refresh Option Labels"))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView);
                // Refresh Labels
                OptionLabelTools.AddObjectOptionLabels(doc, ObjectOpts);
                t.Commit();
            }
        }
    }

    public string GetName() => null;
}
