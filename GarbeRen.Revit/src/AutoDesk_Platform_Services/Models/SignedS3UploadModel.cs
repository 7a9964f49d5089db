using System.Collections.Generic;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// The signed addresses a file is sent to, and the key that completes the upload afterwards.
/// </summary>
public class SignedS3UploadModel
{
    public string UploadKey { get; set; }

    public List<string> Urls { get; set; } = new List<string>();
}
