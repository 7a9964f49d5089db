namespace GarbeRen.Revit;

/// <summary>
/// Represents a project or model available for browsing and selection
/// in the Cloud Sources panel.
/// </summary>
internal class RdoCloudSourceItem
{
	/// <summary>Display name shown in checkbox tree.</summary>
	public string DisplayName { get; set; }

	/// <summary>Cloud Project GUID.</summary>
	public string ProjectGuid { get; set; }

	/// <summary>Cloud Model GUID.</summary>
	public string ModelGuid { get; set; }

	/// <summary>Project id.</summary>
	public string ProjectId { get; set; }

	/// <summary>Folder id.</summary>
	public string FolderId { get; set; }
}
