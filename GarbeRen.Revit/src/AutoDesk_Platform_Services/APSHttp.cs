using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

/// <summary>
/// Sends one request to the cloud and waits for it. The callers run on the Revit UI thread, so the
/// request runs on the thread pool to keep the UI context out of the wait. A request that gets no
/// answer (no connection, time-out) comes back with status 0 and the exception text as body.
/// </summary>
internal static class APSHttp
{
    public static readonly HttpClient SharedClient = new HttpClient();

    public static string Url(string route) => APSSettings.BaseUrl.TrimEnd('/') + route;

    public static string Escape(string segment) => Uri.EscapeDataString(segment ?? "");

    public static HttpRequestMessage Request(HttpMethod method, string url, string accessToken = null)
    {
        var request = new HttpRequestMessage(method, url);
        if (!string.IsNullOrEmpty(accessToken))
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
        return request;
    }

    public static (HttpStatusCode Status, string Body, byte[] Bytes) Send(HttpClient client, HttpRequestMessage request, bool asBytes = false)
    {
        try
        {
            return Task.Run(async () =>
            {
                using (var response = await client.SendAsync(request).ConfigureAwait(false))
                {
                    if (asBytes && response.IsSuccessStatusCode)
                        return (response.StatusCode, (string)null, await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false));

                    string body = response.Content == null ? "" : await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    return (response.StatusCode, body, (byte[])null);
                }
            }).GetAwaiter().GetResult();
        }
        catch (Exception ex)
        {
            return ((HttpStatusCode)0, ex.Message, null);
        }
        finally
        {
            request.Dispose();
        }
    }

    public static bool IsSuccess(HttpStatusCode status) => (int)status >= 200 && (int)status < 300;
}
