using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Newtonsoft.Json;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

/// <summary>
/// Holds the signed-in user's token, shared by the whole add-in, and keeps it fresh. The token is
/// active until ExpiresIn seconds after it was set; after that RefreshToken trades the refresh
/// token for a new pair.
/// </summary>
public class TokenHandler
{
    private static TokenResponseModel _currentToken;
    private static DateTime _expiresAtUtc = DateTime.MinValue;

    private readonly HttpClient _httpClient;

    /// <summary>
    /// Null while nobody is signed in. Setting it starts the token's lifetime.
    /// </summary>
    public static TokenResponseModel CurrentToken
    {
        get => _currentToken;
        set
        {
            _currentToken = value;
            _expiresAtUtc = value == null ? DateTime.MinValue : DateTime.UtcNow.AddSeconds(value.ExpiresIn);
        }
    }

    public TokenHandler(HttpClient httpClient = null)
    {
        _httpClient = httpClient ?? APSHttp.SharedClient;
    }

    public bool IsTokenActive() => CurrentToken != null && DateTime.UtcNow < _expiresAtUtc;

    /// <summary>
    /// Does nothing without a refresh token. When the service refuses the refresh token (a 4xx
    /// answer) the user is signed out (CurrentToken becomes null) and must sign in again; when the
    /// service can't be reached or fails, the old token stays.
    /// </summary>
    public void RefreshToken()
    {
        string refreshToken = CurrentToken?.RefreshToken;
        if (string.IsNullOrEmpty(refreshToken))
            return;

        var (status, token) = RequestToken(new Dictionary<string, string>
        {
            ["grant_type"] = "refresh_token",
            ["refresh_token"] = refreshToken,
            ["client_id"] = APSSettings.ClientId
        });

        if (token != null)
            CurrentToken = token;
        else if ((int)status >= 400 && (int)status < 500)
            DisableToken();
    }

    /// <summary>
    /// Signs out: the token is dropped.
    /// </summary>
    public void DisableToken() => CurrentToken = null;

    /// <summary>
    /// Trades an authorisation code (and the PKCE verifier its request was made with) for a token
    /// pair. Returns null when the service refuses.
    /// </summary>
    internal TokenResponseModel ExchangeCode(string code, string codeVerifier)
    {
        return RequestToken(new Dictionary<string, string>
        {
            ["grant_type"] = "authorization_code",
            ["code"] = code,
            ["client_id"] = APSSettings.ClientId,
            ["redirect_uri"] = APSSettings.CallbackUrl,
            ["code_verifier"] = codeVerifier
        }).Token;
    }

    private (HttpStatusCode Status, TokenResponseModel Token) RequestToken(Dictionary<string, string> form)
    {
        var request = APSHttp.Request(HttpMethod.Post, APSHttp.Url("/authentication/v2/token"));
        request.Content = new FormUrlEncodedContent(form);

        var (status, body, _) = APSHttp.Send(_httpClient, request);
        if (!APSHttp.IsSuccess(status))
            return (status, null);

        return (status, JsonConvert.DeserializeObject<TokenResponseModel>(body));
    }
}
