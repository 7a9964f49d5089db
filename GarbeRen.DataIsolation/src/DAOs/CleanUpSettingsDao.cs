/*
 * Reads and writes nine clean-up flags as attributes on the root element of one XML file whose
 * path is fixed at construction. All file access goes through the injected XML service. The
 * parameterless read loads the document and hands it to the XDocument overload. Saving makes sure
 * the file exists, loads it, updates each attribute in place and writes the whole document back,
 * touching no other attribute or element. The same path is returned by getDatabaseIdentifier.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
	/// <summary>
	/// Stores clean-up checkbox choices as boolean attributes on the root element of the settings
	/// XML file.
	/// </summary>
	public class CleanUpSettingsDao : ICleanUpSettingsDao, IDataAccessObject
	{
		/// <summary>
		/// Passed to every service call; it is set once in the constructor and is never null.
		/// </summary>
		private readonly string garberenXmlPath;
		private readonly IGarbeRenXmlService garbeRenXmlService;
		/// <summary>
		/// Unlike SaveCleanUpSettings, this does not call CreateNewFileIfDontExist first, so
		/// reading before any save relies on how GetXdoc handles a missing file.
		/// </summary>
		public CleanUpSettingsDto GetCleanUpSettings()
		{
			XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			return GetCleanUpSettings(xdoc);
		}

		/// <summary>
		/// Any attribute that is missing or will not parse as a bool reads as false, e.g. "yes" or
		/// an absent value gives false.
		/// </summary>
		public CleanUpSettingsDto GetCleanUpSettings(XDocument xdoc)
		{
			var cus = new CleanUpSettingsDto();

			// The ?. turns a missing attribute into null, which TryParse rejects, and && b1 then
			// keeps the result false; "True", "true" and " TRUE " all give true. xdoc.Root is not
			// null-checked, so a document without a root element throws here.
			cus.IsProjectFileSelected = (bool.TryParse(xdoc.Root.Attribute("IsProjectFileSelected")?.Value, out bool b1) && b1);
			cus.IsSheetsFileSelected = (bool.TryParse(xdoc.Root.Attribute("IsSheetsFileSelected")?.Value, out bool b2) && b2);
			cus.IsXMLFileSelected = (bool.TryParse(xdoc.Root.Attribute("IsXMLFileSelected")?.Value, out bool b3) && b3);
			cus.IsSelectAllSelected = (bool.TryParse(xdoc.Root.Attribute("IsSelectAllSelected")?.Value, out bool b4) && b4);
			cus.IsBackupSolvedFilesSelected = (bool.TryParse(xdoc.Root.Attribute("IsBackupSolvedFilesSelected")?.Value, out bool b5) && b5);
			cus.IsSolvedXMLFileSelected = (bool.TryParse(xdoc.Root.Attribute("IsSolvedXMLFileSelected")?.Value, out bool b6) && b6);
			cus.IsSolveHistoryXMLFileSelected = (bool.TryParse(xdoc.Root.Attribute("IsSolveHistoryXMLFileSelected")?.Value, out bool b7) && b7);
			cus.IsBackupRevitFilesSelected = (bool.TryParse(xdoc.Root.Attribute("IsBackupRevitFilesSelected")?.Value, out bool b8) && b8);
			cus.IsPostBackupRevitFilesSelected = (bool.TryParse(xdoc.Root.Attribute("IsPostBackupRevitFilesSelected")?.Value, out bool b9) && b9);

			return cus;
		}

		/// <summary>
		/// The file path itself serves as this object's identifier.
		/// </summary>
		public string getDatabaseIdentifier()
		{
			return garberenXmlPath;
		}

		/// <summary>
		/// Each flag is added when absent or overwritten when present, so saving twice never
		/// duplicates attributes.
		/// </summary>
		public bool SaveCleanUpSettings(CleanUpSettingsDto cus)
		{
			// Creates the file first so Root is present for a new project.
			garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

			// Loaded only after the create call, so a first save still finds a root element to
			// attach attributes to.
			XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

			// Names must match the ones read in GetCleanUpSettings exactly, since XML attribute
			// names are case-sensitive; a mismatch on either side silently reads back as false.
			XAttribute xa1 = xdoc.Root.Attribute("IsProjectFileSelected");

			if (xa1 == null)
			{
				// The XAttribute constructor formats a bool through XmlConvert as lowercase
				// "true"/"false", while updates below write "True"/"False"; both forms parse back
				// the same.
				xdoc.Root.Add(new XAttribute("IsProjectFileSelected", cus.IsProjectFileSelected));
			}
			else
			{
				// bool.ToString writes "True" or "False", which bool.TryParse reads back
				// regardless of case.
				xa1.Value = cus.IsProjectFileSelected.ToString();
			}

			XAttribute xa2 = xdoc.Root.Attribute("IsSheetsFileSelected");

			if (xa2 == null)
			{
				xdoc.Root.Add(new XAttribute("IsSheetsFileSelected", cus.IsSheetsFileSelected));
			}
			else
			{
				xa2.Value = cus.IsSheetsFileSelected.ToString();
			}

			XAttribute xa3 = xdoc.Root.Attribute("IsXMLFileSelected");

			if (xa3 == null)
			{
				xdoc.Root.Add(new XAttribute("IsXMLFileSelected", cus.IsXMLFileSelected));
			}
			else
			{
				xa3.Value = cus.IsXMLFileSelected.ToString();
			}

			XAttribute xa4 = xdoc.Root.Attribute("IsSelectAllSelected");

			if (xa4 == null)
			{
				xdoc.Root.Add(new XAttribute("IsSelectAllSelected", cus.IsSelectAllSelected));
			}
			else
			{
				xa4.Value = cus.IsSelectAllSelected.ToString();
			}

			XAttribute xa5 = xdoc.Root.Attribute("IsBackupSolvedFilesSelected");

			if (xa5 == null)
			{
				xdoc.Root.Add(new XAttribute("IsBackupSolvedFilesSelected", cus.IsBackupSolvedFilesSelected));
			}
			else
			{
				xa5.Value = cus.IsBackupSolvedFilesSelected.ToString();
			}

			XAttribute xa6 = xdoc.Root.Attribute("IsSolvedXMLFileSelected");

			if (xa6 == null)
			{
				xdoc.Root.Add(new XAttribute("IsSolvedXMLFileSelected", cus.IsSolvedXMLFileSelected));
			}
			else
			{
				xa6.Value = cus.IsSolvedXMLFileSelected.ToString();
			}

			XAttribute xa7 = xdoc.Root.Attribute("IsSolveHistoryXMLFileSelected");

			if (xa7 == null)
			{
				xdoc.Root.Add(new XAttribute("IsSolveHistoryXMLFileSelected", cus.IsSolveHistoryXMLFileSelected));
			}
			else
			{
				xa7.Value = cus.IsSolveHistoryXMLFileSelected.ToString();
			}

			XAttribute xa8 = xdoc.Root.Attribute("IsBackupRevitFilesSelected");

			if (xa8 == null)
			{
				xdoc.Root.Add(new XAttribute("IsBackupRevitFilesSelected", cus.IsBackupRevitFilesSelected));
			}
			else
			{
				xa8.Value = cus.IsBackupRevitFilesSelected.ToString();
			}

			XAttribute xa9 = xdoc.Root.Attribute("IsPostBackupRevitFilesSelected");

			if (xa9 == null)
			{
				xdoc.Root.Add(new XAttribute("IsPostBackupRevitFilesSelected", cus.IsPostBackupRevitFilesSelected));
			}
			else
			{
				xa9.Value = cus.IsPostBackupRevitFilesSelected.ToString();
			}

			// Nothing reaches disk before this single write, so an exception in any earlier step
			// leaves the file as it was.
			garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

			// Always returns true. Failures show up as exceptions instead.
			return true;
		}

		/// <summary>
		/// Both arguments are required; a null throws ArgumentNullException naming that parameter.
		/// </summary>
		public CleanUpSettingsDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
		{
			// Only null is rejected; an empty or nonexistent path is accepted here and only
			// surfaces at the first service call.
			garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
			this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
		}
	}
}
