/*
 * Returns a PostHogService only when configuration enables it and supplies a non-empty API key,
 * and otherwise returns null, so callers must null-check.
 */
using Microsoft.Extensions.Configuration;

namespace GarbeRen.PostHog;

public static class PostHogServiceFactory
{
    public static PostHogService? CreateIfEnabled(IConfiguration configuration)
    {
        var config = PostHogConfig.FromConfiguration(configuration);
        if (!config.Enabled || string.IsNullOrEmpty(config.ApiKey))
            return null;

        return new PostHogService(config.ApiKey, config.Host);
    }
}
