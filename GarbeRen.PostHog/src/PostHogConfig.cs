/*
 * Builds settings from the "PostHog" configuration section, keeping each default when its key is
 * absent or unusable.
 */
using Microsoft.Extensions.Configuration;

namespace GarbeRen.PostHog;

public class PostHogConfig
{
    public bool Enabled { get; set; }
    public string ApiKey { get; set; } = string.Empty;
    public string Host { get; set; } = "https://us.i.posthog.com";

    public static PostHogConfig FromConfiguration(IConfiguration configuration)
    {
        var section = configuration.GetSection("PostHog");
        var config = new PostHogConfig();

        // A missing or unparseable value leaves Enabled false, so "yes" or "1" does not enable it.
        if (bool.TryParse(section["Enabled"], out var enabled))
            config.Enabled = enabled;

        var apiKey = section["ApiKey"];
        // Empty values are ignored, so a blank Host entry keeps the default URL.
        if (!string.IsNullOrEmpty(apiKey))
            config.ApiKey = apiKey;

        var host = section["Host"];
        if (!string.IsNullOrEmpty(host))
            config.Host = host;

        return config;
    }
}
