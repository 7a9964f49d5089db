/*
 * Builds selectable groups of exported CAD views from solved option set folders on disk. For each
 * option set it reads every XML file in the subfolder named by the set's code, keeps those whose
 * root is an ExportedView and whose matching DWG exists, and groups them by view type into a
 * per-set SolvedOptionSet appended to the caller's SolvedOptionSets. A combined list holds one
 * clone per view name per type across all sets; it is returned sorted by group name, with each
 * group's views sorted by view name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.IO;
using System.Windows;
using System.Xml.Linq;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Models;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
	public class CreateSolvedCADLinkViewsDao : ICreateSolvedCADLinkViewsDao
	{
		public CreateSolvedCADLinkViewsDao()
		{
		}

		public ObservableCollection<ExportedViewGroup> GetViewGroupsForCADLink(FilteredElementCollector cViewPlans, System.IO.DirectoryInfo diSolvedSets, ObservableCollection<SolvedOptionSet> SolvedOptionSets, ObservableCollection<OptSet> OptSets)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "CreateSolvedCADLinkViewsDao", "GetViewGroupsForCADLink"), null);

			ObservableCollection<ExportedViewGroup> returnVal;
			List<ExportedViewGroup> evgs = new List<ExportedViewGroup>();

			//Get all the groups
			foreach (var osTmp in OptSets)
			{
				var solvedOptionSet = new SolvedOptionSet();
				solvedOptionSet.OptionSet = osTmp;

				// The subfolder path is the solved sets root plus the option set code, e.g.
				// root\A01 for code A01.
				var diXml = new DirectoryInfo(String.Format("{0}\\{1}", diSolvedSets.FullName, osTmp.Code));
				foreach (var fiTmp in diXml.GetFiles("*.xml"))
				{
					try
					{
						var xd = XDocument.Load(fiTmp.FullName);
						//Create the ExportedView from the XElement
						var nodeTmp = xd.Root;


						//Check to ensure the node type is of ExportedView
						if ((nodeTmp.Name == "ExportedView"))
						{
							//Set the file paths for the DWG file
							var drawingFileInfo = new FileInfo($@"{diXml.FullName}\{xd.Root.Attribute("DrawingFileName").Value}.dwg");

							// An XML entry without its DWG beside it is skipped without a warning.
							if (drawingFileInfo.Exists == true)
							{

								var ev = new ExportedView(xd.Root);
								ev.DrawingFilePath = drawingFileInfo.FullName;
								ev.DrawingFileName = xd.Root.Attribute("DrawingFileName").Value;

								//Determine if the view is published to the set
								var views = cViewPlans.Select(vpTmp => (View)vpTmp).Where(vpTmp => string.CompareOrdinal(vpTmp.Name, ev.DrawingFileName) == 0).ToList();
								// A view plan whose name ordinally equals the drawing file name
								// means the drawing is already published, so the view is shown but
								// not selectable.
								if (views.Count > 0)
								{
									ev.IsEnabled = false;
								}


								// Groups are matched by comparing their Name to the view type's
								// string form.
								var evgt = solvedOptionSet.ExportedViewGroups.Where(evgTmp => string.CompareOrdinal(evgTmp.Name, ev.ViewType.ToString()) == 0);

								if (evgt.Count() > 0)
								{
									evgt.ElementAtOrDefault(0).ExportedViews.Add(ev);
								}
								else
								{
									var evgNew = new ExportedViewGroup(ev.ViewType);
									evgNew.ExportedViews.Add(ev);
									solvedOptionSet.ExportedViewGroups.Add(evgNew);
								}

								//Build a limited set of groups
								var evgsGlobal = evgs.Where(evgTmp => string.CompareOrdinal(evgTmp.Name, ev.ViewType.ToString()) == 0);

								// Only the first view seen for each ViewName is kept, so the same
								// view from later option sets is not added again.
								if (evgsGlobal.Count() > 0)
								{
									var evgTmp = evgsGlobal.ElementAtOrDefault(0);
									var fEvs = evgTmp.ExportedViews.Where(evTmp => string.CompareOrdinal(evTmp.ViewName, ev.ViewName) == 0);
									if (fEvs.Count() < 1)
									{
										evgTmp.ExportedViews.Add(ev.Clone(false));
									}
								}
								else
								{
									var evgNew = new ExportedViewGroup(ev.ViewType);
									evgNew.ExportedViews.Add(ev.Clone(false));
									evgs.Add(evgNew);
								}
							}
						}
					}
					catch (Exception ex)
					{
						// A malformed file or missing DrawingFileName attribute is logged and
						// skipped, so one bad file does not stop the rest.
						Logger.LogWarning(ex);
					}
				}

				SolvedOptionSets.Add(solvedOptionSet);
			}

			var evgsSortedByEvgsList = evgs.OrderBy(evgTmp => evgTmp.Name);

			foreach (var evgTmp in evgsSortedByEvgsList)
			{
				//Sort the export views
				evgTmp.ExportedViews = new ObservableCollection<ExportedView>(evgTmp.ExportedViews.OrderBy(evTmp => evTmp.ViewName).ToList());
			}

			returnVal = new ObservableCollection<ExportedViewGroup>(evgsSortedByEvgsList.ToList());
			return returnVal;
		}
	}
}
