/*
 * Keeps solve routines as SolveRoutine elements under a SolveRoutines element below the root of
 * one XML file, which is reached through an injected XML service. Each element stores its values
 * as attributes. Every method first asks the service to validate that element, passing create as
 * true only when adding, and returns quietly if validation fails. It then loads the document,
 * changes or reads it, and saves it back. Routines are told apart by their GUID attribute.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
	public class AcadSolveRoutineDao : IDataAccessObject, IAcadSolveRoutineDao
	{
		private readonly string garberenXmlPath;
		private readonly IGarbeRenXmlService garbeRenXmlService;

		public void AddSolveRoutine(AcadSolveRoutineDto sr)
		{
			// Validation runs before the null check, so a null routine is ignored rather than
			// rejected when validation fails.
			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", true))) return;
			if (sr == null) throw new ArgumentNullException(nameof(sr), "SolveRoutine cannot be null.");

			var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

			var routine = new XElement("SolveRoutine");
			// XAttribute writes ints and bools in XML form, so booleans become true or false,
			// which bool.Parse in GetSolveRoutines reads back.
			routine.Add(new XAttribute("Trigger", sr.Trigger));
			routine.Add(new XAttribute("Action", sr.Action));
			routine.Add(new XAttribute("ActionString", sr.ActionString));
			routine.Add(new XAttribute("ExecutePostMirror", sr.ExecutePostMirror));
			routine.Add(new XAttribute("Rule", sr.Rule));
			routine.Add(new XAttribute("IsEnabled", sr.IsEnabled));
			routine.Add(new XAttribute("GUID", sr.GUID));

			xdoc.Root.Element("SolveRoutines").Add(routine);

			garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
		}

		public void DeleteSolveRoutine(AcadSolveRoutineDto sr)
		{
			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", false))) return;

			var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			// Only the first element with a matching GUID is removed and any duplicates stay; when
			// none match, nothing is saved.
			var routineElements = xdoc.Root.Element("SolveRoutines").Elements().Where(xelem => xelem.Attribute("GUID")?.Value == sr.GUID).ToList();

			if (routineElements.Count < 1) return;

			routineElements[0].Remove();

			garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
		}

		public void EditSolveRoutine(AcadSolveRoutineDto sr, string id)
		{
			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", false))) return;
			if (sr == null) throw new ArgumentNullException(nameof(sr), "SolveRoutine cannot be null.");

			var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			// Matches on id, not sr.GUID, so the stored GUID never changes. Every child must carry
			// a GUID attribute, or this lookup throws.
			var routineElements = xdoc.Root.Element("SolveRoutines").Elements().Where(xelem => xelem.Attribute("GUID").Value == id).ToList();

			if (routineElements.Count < 1) return;

			var routineElement = routineElements[0];

			routineElement.Attribute("Trigger").SetValue(sr.Trigger);
			routineElement.Attribute("Action").SetValue(sr.Action);
			routineElement.Attribute("ActionString").SetValue(sr.ActionString);

			// Only ExecutePostMirror is added when missing; the other attributes must already
			// exist, because SetValue on an absent one throws.
			if (routineElement.Attribute("ExecutePostMirror") == null)
			{
				routineElement.Add(new XAttribute("ExecutePostMirror", sr.ExecutePostMirror));
			}
			else
			{
				routineElement.Attribute("ExecutePostMirror").SetValue(sr.ExecutePostMirror);
			}

			routineElement.Attribute("Rule").SetValue(sr.Rule);
			routineElement.Attribute("IsEnabled").SetValue(sr.IsEnabled);

			garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
		}

		public string getDatabaseIdentifier()
		{
			return garberenXmlPath;
		}

		public IList<AcadSolveRoutineDto> GetSolveRoutines()
		{
			var solveRoutines = new List<AcadSolveRoutineDto>();

			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", false)))
			{
				return solveRoutines;
			}

			XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			IEnumerable<XElement> xelems = xdoc.Root.Element("SolveRoutines").Elements();

			if (!(xelems.Any()))
			{
				return solveRoutines;
			}

			foreach (XElement xelem in xelems)
			{
				// ExecutePostMirror defaults to false and is overwritten below only when the
				// attribute exists. The numeric and other boolean attributes must be present,
				// since int.Parse and bool.Parse throw on null; for example, Trigger="3" gives 3.
				var srm = new AcadSolveRoutineDto { Trigger = int.Parse(xelem.Attribute("Trigger")?.Value), Action = int.Parse(xelem.Attribute("Action")?.Value), ActionString = xelem.Attribute("ActionString")?.Value, ExecutePostMirror = false, Rule = xelem.Attribute("Rule")?.Value, IsEnabled = bool.Parse(xelem.Attribute("IsEnabled")?.Value), GUID = xelem.Attribute("GUID")?.Value, };

				if (xelem.Attribute("ExecutePostMirror") != null)
				{
					srm.ExecutePostMirror = bool.Parse(xelem.Attribute("ExecutePostMirror")?.Value);
				}
				solveRoutines.Add(srm);
			}
			return solveRoutines;
		}

		public AcadSolveRoutineDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
		{
			garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
			this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
		}
	}
}
