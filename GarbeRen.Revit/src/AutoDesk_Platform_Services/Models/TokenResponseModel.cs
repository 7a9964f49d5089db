using Newtonsoft.Json;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// The token pair the sign-in service hands out: the access token sent with every request, and the
/// refresh token that buys a new pair when ExpiresIn seconds have passed.
/// </summary>
public class TokenResponseModel
{
    [JsonProperty("access_token")]
    public string AccessToken { get; set; }

    [JsonProperty("refresh_token")]
    public string RefreshToken { get; set; }

    [JsonProperty("expires_in")]
    public int ExpiresIn { get; set; }

    [JsonProperty("token_type")]
    public string TokenType { get; set; }
}
