/*
 * Turns an absolute path into one relative to a base folder.
 */
using System;

namespace GarbeRen.DataIsolation.Helpers;

public static class Tools
{
    public static string GetRelativePath(string fullPath, string basePath)
    {
        try
        {
            Uri baseUri = new(basePath);
            Uri fullUri = new(fullPath);

            Uri relativeUri = baseUri.MakeRelativeUri(fullUri);
            // MakeRelativeUri returns forward slashes and escapes such as %20. These are turned
            // back into backslashes and spaces.
            string relativePath = Uri.UnescapeDataString(relativeUri.ToString().Replace("/", "\\"));

            // Base "C:\a\b\" and full "C:\a\b\c.txt" give "c.txt", which becomes ".\c.txt".
            // Results that already start with "." keep their form.
            if (!relativePath.StartsWith("."))
                relativePath = ".\\" + relativePath;

            return relativePath;
        }
        catch
        {
            // Relative inputs can't form a Uri and throw, so the full path comes back unchanged.
            return fullPath;
        }
    }
}
