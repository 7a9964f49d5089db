/*
 * Holds a cloud-hosted source model's display name and its project, model and folder identifiers
 * as plain strings, with no checks on their form.
 */
namespace GarbeRen.Revit;

/// <summary>
/// A cloud-hosted source model entry.
/// </summary>
internal class RdoCloudSourceItem
{
    private string _DisplayName;
    private string _ProjectGuid;
    private string _ModelGuid;
    private string _ProjectId;
    private string _FolderId;

    /// <summary>
    /// The constructor sets nothing, so every identifier stays null until assigned.
    /// </summary>
    public RdoCloudSourceItem()
    {
    }
    public string DisplayName { get => _DisplayName; set => _DisplayName = value; }
    public string ProjectGuid { get => _ProjectGuid; set => _ProjectGuid = value; }
    public string ModelGuid { get => _ModelGuid; set => _ModelGuid = value; }
    public string ProjectId { get => _ProjectId; set => _ProjectId = value; }
    public string FolderId { get => _FolderId; set => _FolderId = value; }
}
