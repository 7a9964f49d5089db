using GarbeRen.DataIsolation.Interfaces;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs;
/// <summary>
/// Reads option selections for the validation browser from one garberen XML file, through the
/// shared XML service.
/// </summary>
public class ValidationBrowserDao : IDataAccessObject, IValidationBrowserDao
{
	private readonly string garberenXmlPath;
	private readonly IGarbeRenXmlService garbeRenXmlService;
	/// <summary>
	/// The file path doubles as the identifier, so two instances on the same file report the same
	/// identifier.
	/// </summary>
	public string getDatabaseIdentifier()
	{
		return garberenXmlPath;
	}

	/// <summary>
	/// True when the code matches no OptSet, when that set has no OptSels child elements, or when
	/// the OptSets root is absent.
	/// </summary>
	public bool HasNoOptSels(string code)
	{
		return !GetOptSelsElements(code).Any();
	}
	public IEnumerable<XElement> GetOptSelsElements(string code)
	{
		// Passing false asks the service to check for OptSets without creating it, so a read never
		// adds the element.
		if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false)) { return Enumerable.Empty<XElement>(); }

		var xdoc = GetXdoc();

		// The code comparison ignores case, so "ab1" and "AB1" match the same OptSet.
		var optSetElements = xdoc.Root.Element("OptSets").Elements("OptSet")
			.Where(xelem => string.Equals((string)xelem.Attribute("Code"), code, System.StringComparison.OrdinalIgnoreCase)).ToList();
		// With duplicate codes only the first match in document order is used; the rest are
		// ignored.
		if (optSetElements.Count > 0)
		{
			// If the matched OptSet has no OptSels child, Element returns null and an empty
			// sequence is returned.
			return (optSetElements[0].Element("OptSels"))?.Elements() ?? Enumerable.Empty<XElement>();
		}
		return Enumerable.Empty<XElement>();
	}

	public XDocument GetXdoc()
	{
		return garbeRenXmlService.GetXdoc(garberenXmlPath);
	}

	/// <summary>
	/// Both arguments are required; null throws here rather than on first use.
	/// </summary>
	public ValidationBrowserDao(string garberenXmlPath, IGarbeRenXmlService garbeRenXmlService)
	{
		this.garberenXmlPath = garberenXmlPath ?? throw new System.ArgumentNullException(nameof(garberenXmlPath), "GarberensXmlPath cannot be null.");
		this.garbeRenXmlService = garbeRenXmlService ?? throw new System.ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
	}
}
