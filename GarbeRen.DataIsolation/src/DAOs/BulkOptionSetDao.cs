using System;
using System.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs;
/// <summary>
/// Checks option sets made in the bulk option-set editor against the OptSets of one garberen XML
/// file, through the shared XML service.
/// </summary>
public class BulkOptionSetDao : IDataAccessObject, IBulkOptionSetDao
{
	private readonly string garberenXmlPath;
	private readonly IGarbeRenXmlService garbeRenXmlService;

	public string getDatabaseIdentifier()
	{
		return garberenXmlPath;
	}

	/// <summary>
	/// Codes compare without regard to case, as OptSetDao finds them; a file without OptSets holds
	/// none.
	/// </summary>
	public bool CheckOptionNotExistInProject(OptSetDto ost)
	{
		if (ost == null) throw new ArgumentNullException(nameof(ost), "OptSet cannot be null.");
		var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
		if (!garbeRenXmlService.ValRootElem(xdoc, "OptSets")) return true;
		return !xdoc.Root.Element("OptSets").Elements("OptSet")
			.Any(xelem => string.Equals((string)xelem.Attribute("Code"), ost.Code, StringComparison.OrdinalIgnoreCase));
	}

	public BulkOptionSetDao(string garberenXmlPath, IGarbeRenXmlService garbeRenXmlService)
	{
		this.garberenXmlPath = garberenXmlPath ?? throw new ArgumentNullException(nameof(garberenXmlPath));
		this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService));
	}
}
