/*
 * Reads and writes named attributes on an AutodeskDocs element under the root of one XML file,
 * through an injected XML service. Reading returns an empty string when validation fails or the
 * attribute is absent. Saving first calls the service's file check, validates with create set,
 * then adds or overwrites the attribute and saves.
 */
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
	public class AutodeskDocsAttributeDao : IAutodeskDocsAttributeDao, IDataAccessObject
	{
		private readonly string garberenXmlPath;
		private readonly IGarbeRenXmlService garbeRenXmlService;

		public string GetAutodeskDocsAttributeValue(string attributeName, bool create)
		{
			var attributeValue = string.Empty;

			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "AutodeskDocs", create)))
			{
				attributeValue = string.Empty;
				return attributeValue;
			}

			XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			XElement xelem = xdoc.Root.Element("AutodeskDocs");
			// The null-conditional guards against a missing AutodeskDocs element, which then
			// yields the empty string.
			XAttribute xa = xelem?.Attribute(attributeName);

			if (xa != null)
			{
				attributeValue = xa.Value;
				return attributeValue;
			}
			return attributeValue;
		}

		public string GetAutodeskDocsAttributeValue(string attributeName)
		{
			// Reads without asking the service to create the element.
			return GetAutodeskDocsAttributeValue(attributeName, false);
		}

		public string getDatabaseIdentifier()
		{
			return garberenXmlPath;
		}

		public void SaveAutodeskDocsAttributeValue(string attributeName, string attributeValue)
		{
			garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

			if (!(garbeRenXmlService.ValRootElem(garberenXmlPath, "AutodeskDocs", true))) return;

			XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
			XElement xelem = xdoc.Root.Element("AutodeskDocs");
			// An existing attribute is overwritten in place and a new name is appended, so each
			// name appears only once.
			XAttribute xa = xelem.Attribute(attributeName);
			if (xa == null)
			{
				xelem.Add(new XAttribute(attributeName, attributeValue));
			}
			else
			{
				xa.Value = attributeValue;
			}

			garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath, false);
		}

		public AutodeskDocsAttributeDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
		{
			garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
			this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
		}
	}
}
