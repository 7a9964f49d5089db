/*
 * Holds sign-in and token data for an ACC auto-login helper, filled from a JSON file beside that
 * helper's executable. Every field is hidden from debugger variable windows, while the matching
 * public properties stay visible and are what Newtonsoft.Json fills.
 */
using System.Diagnostics;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json;

namespace GarbeRen.Revit.Models;

public class ACCSettings
{
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private TokenResponseModel? _TokenModel;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string? _ACCUserName;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string? _ACCPassword;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string? _AccessToken;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string? _RefreshToken;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private int _ExpiresIn;
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string? _TokenType;
    public ACCSettings() { }

    public TokenResponseModel? TokenModel { get => _TokenModel; set => _TokenModel = value; }
    public string? ACCUserName { get => _ACCUserName; set => _ACCUserName = value; }
    public string? ACCPassword { get => _ACCPassword; set => _ACCPassword = value; }
    public string? AccessToken { get => _AccessToken; set => _AccessToken = value; }
    public string? RefreshToken { get => _RefreshToken; set => _RefreshToken = value; }
    public int ExpiresIn { get => _ExpiresIn; set => _ExpiresIn = value; }
    public string? TokenType { get => _TokenType; set => _TokenType = value; }

    public ACCSettings LoadSettings()
    {
        // The path is the configured executable path with the executable's file name replaced by a
        // string that begins with a backslash, so the folder and accsettings.json end up joined by
        // two backslashes. A missing file makes ReadAllText throw.
        string jsonContent = File.ReadAllText(SettingTools.GetAppSetting("ACCAutoLoginExecutableLocation").Replace("AutoSigninACC.exe", "\\accsettings.json"));
        // Returns a new instance; the object this is called on is not filled in.
        return JsonConvert.DeserializeObject<ACCSettings>(jsonContent)!;
    }

}
