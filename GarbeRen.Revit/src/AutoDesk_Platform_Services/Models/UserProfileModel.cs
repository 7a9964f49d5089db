namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// The signed-in user, as the user-profile service describes them.
/// </summary>
public class UserProfileModel
{
    public string FirstName { get; set; }

    public string LastName { get; set; }

    public string EmailId { get; set; }
}
