/*
 * Creates a single static, initially empty ArrayList that callers share through a public field.
 */
#nullable enable
using System.Collections;

internal class APIExternalApplications
{
  public static ArrayList g_ExternalApplications;

  static APIExternalApplications()
  {
    APIExternalApplications.g_ExternalApplications = new ArrayList();
  }
}
