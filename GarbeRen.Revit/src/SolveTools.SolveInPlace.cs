/*
 * Builds a solve-in-place preview inside one Revit transaction. It gathers user worksets, narrows
 * the scope box options to those matching the selected options, groups geometry per scope box,
 * copies each group list by its own translation, and stores the IDs of originals and copies on the
 * project information element. SolveInPlace runs the steps in order: GetScopeBoxes trims and
 * prepares the option lists, CopyGroups copies the element lists, and SaveGroups writes the
 * storage entity. The lists filled by CreateGroupedGeometry are read index by index by CopyGroups,
 * so entries at the same index belong together. Failures inside the try blocks are logged or shown
 * instead of rethrown, so the enclosing transactions still commit.
 */
#pragma warning disable CS0612

using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.IO;
using System.Windows;
using System.Runtime.InteropServices;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common.Models;
using System.IO.Compression;
using Autodesk.Revit.Exceptions;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Commands;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;

namespace GarbeRen.Revit
{
	public sealed partial class SolveTools
	{

        /// <summary>
        /// msg is passed by value, so text that GetScopeBoxes assigns through its ref parameter
        /// reaches only this method's copy, not the caller.
        /// </summary>
        public static void SolveInPlace(UIApplication uiapp, Document doc, string lspecfile, List<OptSel> OptSels, bool _3D, bool _3D_Active, bool _3D_SelViews, bool _3D_Plans, List<ViewModel> _ViewPlans, string msg)
		{
            // The same string names the transaction and is passed to GetScopeBoxes as SolveType,
            // where it selects the preview branch of the switch.
            const string tName = "Solve In Place Preview";

            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveInPlace)}");

            using (Transaction t = new Transaction(doc, tName))
            {
                t.Start();

				// This outer sub-transaction is the parent of the nested sub-transactions opened
				// by the helper methods below.
				using (var st = new SubTransaction(doc))
				{
					st.Start();

					var eut = uiapp.Application.Username;

					List<WorksetPreview> wspl = new List<WorksetPreview>();

					// For a non-workshared document wspl stays empty, and it is passed empty to
					// CreateGroupedGeometry.
					if (doc.IsWorkshared == true)
					{
						WorksetKindFilter worksetKindFilter = new WorksetKindFilter(WorksetKind.UserWorkset);
						// Each user workset adds one ElementWorksetFilter to the list, and the
						// filters are then ORed into a single filter.
						FilteredWorksetIterator worksetIterator = new FilteredWorksetCollector(doc).WherePasses(worksetKindFilter).GetWorksetIterator();
						List<ElementFilter> filters = new List<ElementFilter> { };

						while (worksetIterator.MoveNext())
						{
							var workSet = worksetIterator.Current;
							filters.Add(new ElementWorksetFilter(workSet.Id));
							wspl.Add(workSet);
						}

						LogicalOrFilter worksetFilter = new LogicalOrFilter(filters);
						var col = new FilteredElementCollector(doc).WhereElementIsNotElementType().WherePasses(worksetFilter);

						// Only the list passed on drops the workset with this exact name; the OR
						// filter built above still includes it.
						wspl = wspl.Where(w => w.Name != "Shared Levels and Grids").Select(w => w).ToList();
					}

					try
					{
						// The first call is given the selected options with the flag true, and the
						// second call lists every scope box option. The difference between them is
						// taken by Name. For example, if all options are A, B and C and the
						// matching ones are B, the rule-breaking list is A and C.
						List<ScopeBoxOpt> ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, null, null, OptSels, true);
						List<ScopeBoxOpt> AllScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, null, null, null, false);
						List<ScopeBoxOpt> ScopeBoxOptsThatDoNotFollowRules = AllScopeBoxOpts.Except(AllScopeBoxOpts.Where(x => ScopeBoxOpts.Any(x1 => x1.Name == x.Name))).ToList();
						// GetScopeBoxes clears and refills ScopeBoxOpts in place, so it must run
						// before the sort below, which then sees the trimmed list.
						GetScopeBoxes(doc, OptSels, ScopeBoxOpts, AllScopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules, tName, _ViewPlans, ref msg);
                        // Ascending area hands the smallest scope boxes to CreateGroupedGeometry
                        // first.
                        List<ScopeBoxOpt> gs = ScopeBoxOpts.OrderBy(sbo => sbo.Area).ToList();

                        List<Group> zGrps = new List<Group>();
						List<Group> zdGrps = new List<Group>();
                        List<List<ElementId>> zListOfGrps = new List<List<ElementId>>();
						List<XYZ> zTranslations = new List<XYZ>();
						List<XYZ> zTranslationsDetailGroups = new List<XYZ>();

						// SaveGroups assigns its own copy of this parameter, so this variable
						// remains null here.
						IList<Autodesk.Revit.DB.ExtensibleStorage.Entity> entGrps = null;

						var myGroups = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

						var col0 = new FilteredElementCollector(doc);
						col0.OfCategory(BuiltInCategory.OST_ProjectInformation);
						// The first project information element is the host for the stored group
						// list. SaveGroups reads and writes its entity.
						var pGroupInfo = col0.ElementAtOrDefault(0);

						// Recovery from an earlier solve state runs before new grouped geometry is
						// created.
						SolveInPlaceService.RecoverFromStaleSolveState(doc);
						using (var st2 = new SubTransaction(doc))
						{
							st2.Start();
							// Fills zGrps, zdGrps, zListOfGrps and the two translation lists.
							// CopyGroups and SaveGroups consume these lists next.
							SolveInPlaceService.CreateGroupedGeometry(doc, gs, OptSels, zGrps, zdGrps, zListOfGrps, zTranslations, zTranslationsDetailGroups, _3D, tName, _ViewPlans, ref msg, wspl);
							st2.Commit();
						}

						// Copies must exist before saving, because SaveGroups records them with
						// IsOriginal false.
						var copiedGrps = CopyGroups(doc, zGrps, zListOfGrps, zTranslations);
						SaveGroups(doc, zGrps, zdGrps, copiedGrps, myGroups, entGrps, pGroupInfo);

						// These static flags mark the preview as active. The catch block resets
						// IsSIP to false.
						GarbeRenAvailable.IsSIP = true;
						GarbeRenAvailable.IsSIPMode = "Scope Box Preview";
					}
					catch (Exception ex)
					{
						GarbeRenAvailable.IsSIP = false;
						Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("solving in place preview");
						Logger.LogError("SolveInPlace", ex);
					}

					st.Commit();
				}

				t.Commit();
			}
		}

        /// <summary>
        /// Only the two SolveType strings below do any filtering; any other value only loads views.
        /// </summary>
        public static void GetScopeBoxes(Document doc, List<OptSel> OptSels, List<ScopeBoxOpt> ScopeBoxOpts, List<ScopeBoxOpt> AllScopeBoxOpts, List<ScopeBoxOpt> ScopeBoxOptsThatDoNotFollowRules, string SolveType, List<ViewModel> ViewPlans, ref string msg)
		{
			Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetScopeBoxes)}");

			try
			{
				// If loading views fails, a warning is shown and processing continues with the
				// lists as they are.
				OptionTools.GetScopeBoxOptionViews(doc, ScopeBoxOpts, null);
				OptionTools.GetScopeBoxOptionViews(doc, ScopeBoxOptsThatDoNotFollowRules, null);
			}
			catch (Exception ex)
			{
				msg = "Unable To locate all scopeboxes. To ensure GarbeRen Is collecting correct data make sure that there are no spelling errors In Option rules In scopebox options";
				MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK,MessageBoxImage.Warning);
				Logger.LogWarning(ex);
			}

			try
			{
				switch (SolveType)
				{
					case "Solve In Place Preview":
						List<ScopeBoxOpt> ScopeBoxOptsToBeRemoved = new List<ScopeBoxOpt>();
						foreach (var SBOOD in ScopeBoxOptsThatDoNotFollowRules)
						{
							if (SBOOD.bb == null) continue;
							foreach (var SBOO in ScopeBoxOpts)
							{
								if (SBOO.bb == null) continue;
								// Containment is strict in X and Y. For example, a rule-breaking
								// box from (0,0) to (10,10) encloses a selected box from (2,2) to
								// (8,8), so the selected box is removed. A shared edge does not
								// count.
								if (SBOOD.bb.Min.X < SBOO.bb.Min.X && SBOOD.bb.Min.Y < SBOO.bb.Min.Y && SBOOD.bb.Max.X > SBOO.bb.Max.X && SBOOD.bb.Max.Y > SBOO.bb.Max.Y)
								{
									ScopeBoxOptsToBeRemoved.Add(SBOO);
								}
							}
						}

						// The filtered result is copied back into the same list instance, so the
						// caller's list reflects the removal.
						var keptScopeBoxOpts = ScopeBoxOpts.Except(ScopeBoxOpts.Where(x => ScopeBoxOptsToBeRemoved.Any(x1 => x1 == x))).ToList();
						ScopeBoxOpts.Clear();
						ScopeBoxOpts.AddRange(keptScopeBoxOpts);

						try
						{
							OptionTools.GetFilteredScopeBoxOptElems(doc, ScopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules);
						}
						catch (Exception ex)
						{
							msg = "Unable To locate Filtered scopeboxes. To ensure GarbeRen Is collecting correct data make sure that scopebox's are not overlapping";
							MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
							Logger.LogWarning(ex);
						}

						break;
					case "Solve In Place Partial":

						// The partial branch removes nothing. It marks a selected box as a parent
						// when a smaller rule-breaking box lies strictly inside it in X and Y.
						// isParent is only ever set to true here.
						var ScopeBoxOptsSorted00 = ScopeBoxOpts.OrderBy(sbo => sbo.Area).ToList();
						var ScopeBoxOptsThatDoNotFollowRulesSorted00 = ScopeBoxOptsThatDoNotFollowRules.OrderBy(sbo => sbo.Area).ToList();

						foreach (var sbod in ScopeBoxOptsThatDoNotFollowRulesSorted00)
						{
							if (sbod.bb == null) continue;
							foreach (var sbo in ScopeBoxOptsSorted00)
							{
								if (sbo.bb == null) continue;

								if (sbod.Area < sbo.Area)
								{
									if (sbod.bb.Min.X > sbo.bb.Min.X && sbod.bb.Min.Y > sbo.bb.Min.Y && sbod.bb.Max.X < sbo.bb.Max.X && sbod.bb.Max.Y < sbo.bb.Max.Y)
									{
										sbo.isParent = true;
									}
								}
							}
						}

						try
						{
                            OptionTools.GetFilteredScopeBoxOptElemsForPartial(doc, ScopeBoxOpts, ScopeBoxOptsThatDoNotFollowRules);
						}
						catch (Exception ex)
						{
							msg = "Unable to locate Filtered scopeboxes. To ensure GarbeRen is collecting correct data make sure that scopebox's are not overlapping";
							MessageBox.Show(msg, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
							Logger.LogWarning(ex);
						}

						break;
				}
			}
			catch (Exception ex)
			{
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("getting scope boxes");
				Logger.LogError("GetScopeBoxes", ex);
			}
        }

		/// <summary>
		/// Entry i of listOfGrps is copied by Translations[i], so Translations needs at least as
		/// many entries as listOfGrps. A failure at one index is logged and the loop moves to the
		/// next index.
		/// </summary>
		public static List<Group> CopyGroups(Document doc, List<Group> grps, List<List<ElementId>> listOfGrps, List<XYZ> Translations)
		{
			Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CopyGroups)}");

			List<Group> returnGrps = new List<Group>();

            using (var st = new SubTransaction(doc))
            {
                st.Start();

                for (int i = 0; i <= listOfGrps.Count - 1; i++)
			    {
				    try
				    {
					    // ✅ Step 1: Build and validate element list
					    var elementsToCopy = new List<ElementId>();
					    // Deleted or invalid IDs are skipped one by one instead of failing the
					    // whole copy.
					    foreach (var id in listOfGrps[i])
					    {
						    var elem = doc.GetElement(id);
						    if (elem == null || !elem.IsValidObject)
						    {
							    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: Element {id} at index {i} is no longer valid — skipping.");
							    continue;
						    }

						    elementsToCopy.Add(id);

						    // ✅ If it's a group member, add its parent group too
						    if (elem is Group parentGroup && parentGroup.AttachedParentId != ElementId.InvalidElementId)
						    {
							    // An attached group also brings in its parent group when that
							    // parent is still valid, and a duplicate parent is not added
							    // twice.
							    var pElem = doc.GetElement(parentGroup.AttachedParentId);
							    if (pElem != null && pElem.IsValidObject)
								    if (!elementsToCopy.Contains(parentGroup.AttachedParentId))
									    elementsToCopy.Add(parentGroup.AttachedParentId);
						    }
					    }

					    if (elementsToCopy.Count == 0)
					    {
						    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: No valid elements to copy at index {i} — skipping.");
						    continue;
					    }

					    // ✅ Step 2: Safe copy
					    ICollection<ElementId> ici = null;
					    try
					    {
						    // If CopyElements throws, this inner sub-transaction is never
						    // committed, and the index is skipped before any regeneration or type
						    // work.
						    using (var st2 = new SubTransaction(doc))
						    {
							    st2.Start();
							    ici = ElementTransformUtils.CopyElements(doc, elementsToCopy, Translations[i]);
							    st2.Commit();
						    }
					    }
					    catch (Exception exCopy)
					    {
						    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: CopyElements failed at index {i}. Error: {exCopy.Message}");
						    continue;
					    }

					    // ✅ Step 3: Regenerate so pasted groups are fully baked before type operations
					    doc.Regenerate();

					    // ✅ Step 4: Normalize types
					    NormalizePastedGroupTypes(doc, ici);

					    // ✅ Step 5: Collect copied groups
					    if (ici != null)
					    {
						    // Only copied elements that are valid Groups are returned; other
						    // copied elements are not tracked.
						    foreach (var copied in ici)
						    {
							    var elem = doc.GetElement(copied);
							    if (elem is Group g && g.IsValidObject)
								    returnGrps.Add(g);
						    }
					    }
				    }
				    catch (Exception ex)
				    {
					    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(CopyGroups)}: Unable to copy group at index {i}. Error: {ex.Message}");
				    }
			    }

                st.Commit();
            }

            return returnGrps;
		}

        /// <summary>
        /// One child entity is built per valid group: groups from grps and detailGrps get
        /// IsOriginal true, and copies get IsOriginal false. All of them are then stored as the
        /// Groups field of a single entity on pGroupInfo.
        /// </summary>
        public static void SaveGroups(Document doc, List<Group> grps, List<Group> detailGrps, List<Group> copiedGrps, SchemaDto myGroups, IList<Autodesk.Revit.DB.ExtensibleStorage.Entity> entGrps, Element pGroupInfo)
		{
			Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SaveGroups)}");

			using (var st = new SubTransaction(doc))
			{
				st.Start();

				var ent2Save = new List<Autodesk.Revit.DB.ExtensibleStorage.Entity> { };

				foreach (var g in grps)
				{
					if (g == null || g.IsValidObject == false) continue;

					var ent = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
					ent.Set<long>("GroupID", g.Id.Value);
					ent.Set<string>("GroupName", g.Name);
					ent.Set<bool>("IsOriginal", true);//true

					ent2Save.Add((Autodesk.Revit.DB.ExtensibleStorage.Entity)ent.WrappedObject);
				}

				foreach (var g in detailGrps)
				{
					if (g == null || g.IsValidObject == false) continue;

					var ent = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
					ent.Set<long>("GroupID", g.Id.Value);
					ent.Set<string>("GroupName", g.Name);
					ent.Set<bool>("IsOriginal", true);//true

					ent2Save.Add((Autodesk.Revit.DB.ExtensibleStorage.Entity)ent.WrappedObject);
				}

				foreach (var cg in copiedGrps)
				{
					if (cg == null || cg.IsValidObject == false) continue;

					var ent = EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.GarbeRenSolveInPlaceGroupSchema());
					ent.Set<long>("GroupID", cg.Id.Value);
					ent.Set<string>("GroupName", cg.Name);
					ent.Set<bool>("IsOriginal", false);//false

					ent2Save.Add((Autodesk.Revit.DB.ExtensibleStorage.Entity)ent.WrappedObject);
				}

				// Assigning the parameter changes only the local reference; the caller's variable
				// is unaffected.
				entGrps = ent2Save;

				// Save the entity.
				IElementDao elementDao = ElementDaoFactory.Create(pGroupInfo);

				// An existing entity is deleted before the new one is set, so the stored list
				// holds only the groups from this run.
				if (elementDao.GetEntity(myGroups).IsValid())
					elementDao.DeleteEntity(myGroups);

				IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(myGroups);
				entityDao.Set("Groups", entGrps);
				elementDao.SetEntity(entityDao);

				st.Commit();
			}
        }
	}
}
