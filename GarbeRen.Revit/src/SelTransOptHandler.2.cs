/*
 * Carries out requests from the transform-option selection window inside Revit's API context,
 * choosing a branch by the request field. On a selection change it prunes options and relabels. On
 * removal it strips stored mapping data and moves the elements to a default option. On edit it
 * opens the edit dialog and closes the window. Every branch reads and rewrites the shared
 * ExtApp.thisApp.SelTransformOpt state (Opts, SelOpt and the element lists), and model changes run
 * in transactions nested in a TransactionGroup.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GarbeRen.DataIsolation.DTOs;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    public class SelTransOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Read once per Execute; each request kind selects one branch, and any other value only
        /// clears WaitingForRevit.
        /// </summary>
        public SelTransOptRequest request;
        /// <summary>
        /// Schema of the stored mapping data, built once in the constructor and cast to SchemaDto
        /// wherever an element's entity is read or deleted.
        /// </summary>
        private object schem;

        public SelTransOptHandler()
        {
            schem = SchemaProvider.TransformOptionSchema();
        }
        
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(SelTransOptHandler)}.{request.ToString()}");
            
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            
            try
            {
                if (request == SelTransOptRequest.SelChanged)
                {
                    using (TransactionGroup TransGrp = new TransactionGroup(doc, "Select Transform Option"))
                    {
                        TransGrp.Start();
                        // Labels are refreshed only when options remain; if pruning emptied the
                        // list, the window has already been closed.
                        if (this.RefreshSelection(uidoc))
                            this.RefreshLabels(doc, ExtApp.thisApp.SelTransformOpt.SelOpt);
                        
                        // Assimilate merges the inner transactions into a single undo entry.
                        TransGrp.Assimilate();
                    }
                }
                if (request == SelTransOptRequest.RemoveOpt)
                {
                    TransformOpt ActOpt = ExtApp.thisApp.SelTransformOpt.SelOpt;
                    using (TransactionGroup TransGrp = new TransactionGroup(doc, "Remove Transform Option"))
                    {
                        TransGrp.Start();

                        // remove mapping data
                        using (Transaction trans = new Transaction(uidoc.Document, "Remove Transform Option"))
                        {
                            trans.Start();

                            foreach (Element elem in ActOpt.Elems)
                            {
                                IElementDao dao = ElementDaoFactory.Create(elem);
                                if (dao.GetEntity((SchemaDto)schem).IsValid())
                                    dao.DeleteEntity((SchemaDto)schem);
                            }

                            trans.Commit();
                        }

                        // move element to existing default group
                        ObservableCollection<TransformOpt> optsColl = ExtApp.thisApp.SelTransformOpt.Opts;
						// The default group is the first other option whose first condition has a null
						// or empty rule. Options with no conditions never count as default.
						List<TransformOpt> DefOpt = optsColl.Where(TmpOpt => TmpOpt != ActOpt && TmpOpt.Conditions.Count > 0 &&
                                                                       string.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();
                        TransformOpt NewOpt;
                        if (DefOpt.Count > 0)
                        {
                            NewOpt = DefOpt[0];
                            foreach (Element elem in ActOpt.Elems)
                                NewOpt.Elems.Add(elem);
                        }
                        else
                        {
                            // With no default option, a new one gets a copy of the removed
                            // option's element list, so it doesn't share that collection with the
                            // option being dropped.
                            NewOpt = new TransformOpt(doc)
                            {
                                Elem = ActOpt.Elem,
                                Elems = new ObservableCollection<Element>(ActOpt.Elems.ToList())
                            };
                            ExtApp.thisApp.SelTransformOpt.Opts.Add(NewOpt);
                        }

                        // update ui
                        ExtApp.thisApp.SelTransformOpt.SelOpt = NewOpt;
                        // SelOpt has already moved to NewOpt, so removing the old option doesn't
                        // leave SelOpt pointing outside Opts.
                        ExtApp.thisApp.SelTransformOpt.Opts.Remove(ActOpt);

                        // Only elements still valid in the model are selected; for a reused
                        // default option this includes its earlier elements as well as the moved
                        // ones.
                        List<ElementId> ElemIds = new List<ElementId>();
                        foreach (Element elem in NewOpt.Elems)
                            if (elem.IsValidObject)
							    ElemIds.Add(elem.Id);
                        uidoc.Selection.SetElementIds(ElemIds);
                        
                        // refresh labels
                        RefreshLabels(doc, NewOpt);
                        TransGrp.Assimilate();
                    }
                }
                if (request == SelTransOptRequest.ShowEditDialog)
                {
                    TransformOpt SelOpt = ExtApp.thisApp.SelTransformOpt.SelOpt;
                    ExtApp.thisApp.ShowEditTransOptDialog(app, SelOpt);
                    ExtApp.thisApp.SelTransformOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelTransformOpt.Close();
                }
            }
            catch (Exception exc)
            {
                Logger.LogCritical($"Error in {nameof(SelTransOptHandler)}.Execute", exc);
            }
            
            // Runs after every request, including one that threw, because the catch logs and
            // swallows the exception.
            if (ExtApp.thisApp.SelTransformOpt != null)
                ExtApp.thisApp.SelTransformOpt.WaitingForRevit = false;
        }
        
        /// <summary>
        /// Replaces every TransformOptionLabel in the active view with labels for the one given
        /// option, inside its own transaction because Revit allows model changes only within one.
        /// </summary>
        private void RefreshLabels(Document doc, TransformOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelTransOptHandler)}.{"RefreshLabels"}");
            List<TransformOpt> selOpts = new List<TransformOpt>();
            selOpts.Add(SelOpt);
            using (Transaction transaction = new Transaction(doc, "Refresh Option Labels"))
            {
                transaction.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);
                OptionLabelTools.AddTransformOptionLabels(doc, selOpts);
                transaction.Commit();
            }
        }
        
        /// <summary>
        /// Strips elements that are no longer valid or have no Location from each option, drops
        /// options left empty and recomputes the total element count. It returns false and closes
        /// the window when no option remains. Otherwise it selects the active option's elements,
        /// falling back to the first option when the active one emptied.
        /// </summary>
        private bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelTransOptHandler)}.{"RefreshSelection"}");
            SelTransformOpt SelTransOpts = ExtApp.thisApp.SelTransformOpt;
            ObservableCollection<TransformOpt> TransOpts = SelTransOpts.Opts;
            TransformOpt ActOpt = SelTransOpts.SelOpt;

            // adjust collection and count
            List<ObjectOptBase> RemOpts = new List<ObjectOptBase>();

            foreach (TransformOpt AddOpt in TransOpts)
            {
                // Removals are collected first because the collection can't be changed while it is
                // being enumerated; options are removed in a second pass for the same reason.
                List<Element> RemElems = new List<Element>();

                foreach (Element elem in AddOpt.Elems)
                    if (!elem.IsValidObject || elem.Location == null)                    
                        RemElems.Add(elem);

                foreach (Element elem in RemElems)
                    AddOpt.Elems.Remove(elem);

                if (AddOpt.Elems.Count < 1)
                    RemOpts.Add(AddOpt);
            }

            foreach (ObjectOptBase AddRemOpt in RemOpts)
                TransOpts.Remove((TransformOpt)AddRemOpt);                
                
            if (TransOpts.Count > 0)
            {
                // Example: two options with 3 and 2 elements, one of which was deleted, give a
                // count of 4.
                int count = 0;
                foreach (ObjectOptBase AddOpt in TransOpts)
                    count += AddOpt.Elems.Count;				
                        
                SelTransOpts.SelElemCount = count;
            }
            else
            {
                SelTransOpts.Close();
                return false;
            }                
                
            // An active option pruned to zero elements was also removed from Opts, so the first
            // remaining option takes its place.
            if (ActOpt.Elems.Count < 1)
            {
                ActOpt = TransOpts[0];
                SelTransOpts.SelOpt = ActOpt;
            }

            List<ElementId> ElemIds = new List<ElementId>();
            foreach (Element elem in ActOpt.Elems)
                ElemIds.Add(elem.Id);
            uidoc.Selection.SetElementIds(ElemIds);
            uidoc.RefreshActiveView();

            return true;
        }

        public string GetName()
        {
            return null;
        }
    }
}
