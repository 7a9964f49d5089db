// Stand-in for PostHog.PostHogOptions of the PostHog .NET client: the project key and the host to send to.
using System;

namespace PostHog;

public class PostHogOptions
{
    public string? ProjectApiKey { get; set; }
    public Uri? HostUrl { get; set; }
}
