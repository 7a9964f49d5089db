/*
 * Builds the lists of exported views that can be brought into Revit as CAD links, from XML
 * descriptors stored beside DWG files in one subfolder per option set. For each option set it
 * fills a SolvedOptionSet with groups keyed by view type and appends it to the caller's
 * collection. At the same time it builds a combined list of copies, de-duplicated by view name
 * across all option sets, and returns it sorted by group name and then by view name. A view is
 * disabled when an existing Revit view already has its drawing name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Contexts;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public class CreateSolvedCADLinkViewsDao : ICreateSolvedCADLinkViewsDao
    {
        public CreateSolvedCADLinkViewsDao() { }

        /// <summary>
        /// SolvedOptionSets is filled as a side effect, while only the combined groups are
        /// returned. Each OptSet's Code names a subfolder of diSolvedSets.
        /// </summary>
        public ObservableCollection<ExportedViewGroup> GetViewGroupsForCADLink(FilteredElementCollector cViewPlans, DirectoryInfo diSolvedSets, ObservableCollection<SolvedOptionSet> SolvedOptionSets, ObservableCollection<OptSet> OptSets)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "CreateSolvedCADLinkViewsDao", "GetViewGroupsForCADLink"), null);
            ObservableCollection<ExportedViewGroup> result;
            List<ExportedViewGroup> cg = new List<ExportedViewGroup>();
            foreach (OptSet op in OptSets)
            {
                SolvedOptionSet sos = new SolvedOptionSet();
                sos.OptionSet = op;
                DirectoryInfo diSolvedOptionSet = new DirectoryInfo(diSolvedSets.FullName + "\\" + op.Code);
                foreach (FileInfo file in diSolvedOptionSet.GetFiles("*.xml"))
                {
                    try
                    {
                        XDocument xdocEV = XDocument.Load(file.FullName);
                        XElement xelemEV = xdocEV.Root;
                        // Files whose root element is not ExportedView are skipped without
                        // logging.
                        if (xelemEV.Name == (XName)"ExportedView")
                        {
                            // The DWG must sit in the same folder and be named by the
                            // DrawingFileName attribute plus ".dwg", so "L1" looks for "L1.dwg". A
                            // descriptor without its DWG is ignored. A missing attribute throws
                            // and is handled by the catch below.
                            FileInfo fDrawingFile = new FileInfo(diSolvedOptionSet.FullName + "\\" + xdocEV.Root.Attribute("DrawingFileName").Value + ".dwg");
                            if (fDrawingFile.Exists)
                            {
                                ExportedView ev = new ExportedView(xdocEV.Root);
                                ev.DrawingFilePath = fDrawingFile.FullName;
                                ev.DrawingFileName = xdocEV.Root.Attribute("DrawingFileName").Value;
                                // The name comparison is case-sensitive (ignoreCase is false), so
                                // a view named "l1" does not disable a drawing named "L1".
                                int cntViews = ((IEnumerable<Element>)cViewPlans).Select((vpTmp) => (View)vpTmp).Where((vpTmp) => Operators.CompareString(vpTmp.Name, ev.DrawingFileName, false) == 0).ToList<View>().Count;
                                if (cntViews > 0)
                                    ev.IsEnabled = false;
                                // A group's Name is matched against the view type's string form.
                                // The first matching group takes the view; otherwise a new group
                                // is created.
                                IEnumerable<ExportedViewGroup> result12 = sos.ExportedViewGroups.Where((evgTmp) => Operators.CompareString(evgTmp.Name, ev.ViewType.ToString(), false) == 0);
                                if (result12.Count<ExportedViewGroup>() > 0)
                                    result12.ElementAtOrDefault(0).ExportedViews.Add(ev);
                                else
                                {
                                    ExportedViewGroup evg4 = new ExportedViewGroup(ev.ViewType);
                                    evg4.ExportedViews.Add(ev);
                                    sos.ExportedViewGroups.Add(evg4);
                                }
                                // The combined list receives ev.Clone(false) rather than ev
                                // itself. Within a type group, only the first view with a given
                                // ViewName is kept, so a view found in several option sets appears
                                // once.
                                IEnumerable<ExportedViewGroup> i12 = cg.Where((evgTmp) => Operators.CompareString(evgTmp.Name, ev.ViewType.ToString(), false) == 0);
                                if (i12.Count<ExportedViewGroup>() > 0)
                                {
                                    ExportedViewGroup evg1g = i12.ElementAtOrDefault(0);
                                    IEnumerable<ExportedView> result13 = evg1g.ExportedViews.Where((evTmp) => Operators.CompareString(evTmp.ViewName, ev.ViewName, false) == 0);
                                    if (result13.Count<ExportedView>() < 1)
                                        evg1g.ExportedViews.Add(ev.Clone(false));
                                }
                                else
                                {
                                    ExportedViewGroup evg2 = new ExportedViewGroup(ev.ViewType);
                                    evg2.ExportedViews.Add(ev.Clone(false));
                                    cg.Add(evg2);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure on one file is logged as a warning and the loop moves on to
                        // the next file.
                        ProjectData.SetProjectError(ex);
                        Exception exception = ex;
                        Logger.LogWarning(exception);
                        ProjectData.ClearProjectError();
                    }
                }
                // The set is added even when none of its files were usable, leaving it with no
                // groups.
                SolvedOptionSets.Add(sos);
            }
            IOrderedEnumerable<ExportedViewGroup> sortedGroups = cg.OrderBy((evgTmp) => evgTmp.Name);
            foreach (ExportedViewGroup evg in sortedGroups)
                evg.ExportedViews = new ObservableCollection<ExportedView>(evg.ExportedViews.OrderBy((evTmp) => evTmp.ViewName).ToList<ExportedView>());
            result = new ObservableCollection<ExportedViewGroup>(sortedGroups.ToList<ExportedViewGroup>());
            return result;
        }
    }
}
