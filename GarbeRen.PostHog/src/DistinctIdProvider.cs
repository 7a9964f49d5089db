/*
 * Returns a stable per-user GUID string kept in a text file under the local application data
 * folder, reusing the stored value when it parses and otherwise generating, writing and returning
 * a new one.
 */
using System;
using System.IO;

namespace GarbeRen.PostHog;

public static class DistinctIdProvider
{
    private const string FileName = "posthog_distinct_id.txt";

    public static string GetOrCreateDistinctId()
    {
        var appDataDir = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "GarbeRen");
        var filePath = Path.Combine(appDataDir, FileName);

        if (File.Exists(filePath))
        {
            var existing = File.ReadAllText(filePath).Trim();
            // A missing, empty or non-GUID file falls through here and is overwritten with a fresh
            // ID.
            if (Guid.TryParse(existing, out _))
                return existing;
        }

        if (!Directory.Exists(appDataDir))
            Directory.CreateDirectory(appDataDir);

        var id = Guid.NewGuid().ToString();
        File.WriteAllText(filePath, id);
        return id;
    }
}
