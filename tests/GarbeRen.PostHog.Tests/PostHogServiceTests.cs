/*
 * Tests the analytics factory and service built on the PostHog .NET client. The factory returns a
 * service only when Enabled reads as true and an API key is set. The distinct id is kept in a file
 * under local application data, and Capture and SetGroup forward events to the client. The
 * constructor redirects XDG_DATA_HOME to a fresh temp folder for each test and Dispose restores
 * it, so every test starts without an id file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using GarbeRen.PostHog;
using Microsoft.Extensions.Configuration;
using PostHog;
using Xunit;

/// <summary>
/// The distinct-id file lives under the local application data folder, which Mono takes from
/// XDG_DATA_HOME; each test points it at a folder of its own. The host is always this machine.
/// </summary>
public sealed class PostHogServiceTests : IDisposable
{
    private const string Host = "http://127.0.0.1:8010/";
    private readonly string dataHome = Path.Combine(Path.GetTempPath(), "phtest-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Saved so Dispose can put the variable back.
    /// </summary>
    private readonly string oldDataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME");

    public PostHogServiceTests() => Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome);

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", oldDataHome);
        if (Directory.Exists(dataHome)) Directory.Delete(dataHome, true);
    }

    /// <summary>
    /// Rebuilt on each access, so the path follows the redirected data folder.
    /// </summary>
    private string IdFile => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GarbeRen", "posthog_distinct_id.txt");

    /// <summary>
    /// Each key gets the PostHog: prefix, so ("ApiKey", "k") becomes PostHog:ApiKey = k in the
    /// in-memory configuration.
    /// </summary>
    private static IConfiguration Settings(params (string Key, string Value)[] values) =>
        new ConfigurationBuilder().AddInMemoryCollection(values.ToDictionary(v => "PostHog:" + v.Key, v => v.Value)).Build();

    /// <summary>
    /// Reads the service's private _client field by reflection, giving the tests the client's
    /// recorded events, groups, flush count and disposed flag.
    /// </summary>
    private static PostHogClient ClientOf(PostHogService service) =>
        (PostHogClient)typeof(PostHogService).GetField("_client", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(service);

    [Fact]
    public void ServiceIsMadeOnlyWhenEnabledWithAKey()
    {
        // A missing Enabled, Enabled = yes, and an empty key each give null, so yes does not count
        // as true.
        Assert.Null(PostHogServiceFactory.CreateIfEnabled(Settings(("ApiKey", "k"), ("Host", Host))));
        Assert.Null(PostHogServiceFactory.CreateIfEnabled(Settings(("Enabled", "yes"), ("ApiKey", "k"), ("Host", Host))));
        Assert.Null(PostHogServiceFactory.CreateIfEnabled(Settings(("Enabled", "true"), ("ApiKey", ""), ("Host", Host))));
        // A refused setup does not create the id file.
        Assert.False(File.Exists(IdFile));

        // Enabled = True is accepted, so the flag is read without regard to case.
        using var service = PostHogServiceFactory.CreateIfEnabled(Settings(("Enabled", "True"), ("ApiKey", "phc_key"), ("Host", Host)));
        var options = ClientOf(service).Options;
        Assert.Equal(("phc_key", new Uri(Host)), (options.ProjectApiKey, options.HostUrl));
    }

    [Fact]
    public void DistinctIdIsCreatedOnceAndReused()
    {
        var id = DistinctIdProvider.GetOrCreateDistinctId();
        // The first call writes a GUID to the file, and later calls return the same value.
        Assert.True(Guid.TryParse(File.ReadAllText(IdFile), out _));
        Assert.Equal(id, DistinctIdProvider.GetOrCreateDistinctId());

        // A file that does not hold a GUID is replaced with a newly generated id.
        File.WriteAllText(IdFile, "not an id");
        var fresh = DistinctIdProvider.GetOrCreateDistinctId();
        Assert.NotEqual(id, fresh);
        Assert.Equal(fresh, File.ReadAllText(IdFile));
    }

    [Fact]
    public void CapturedEventsReachTheClientWithTheIdAndGroup()
    {
        // Creating the service has already written the id file, which the next line reads.
        var service = PostHogServiceFactory.CreateIfEnabled(Settings(("Enabled", "true"), ("ApiKey", "k"), ("Host", Host)));
        var client = ClientOf(service);
        var id = File.ReadAllText(IdFile);

        service.Capture("solve_started", new Dictionary<string, string> { ["plan"] = "A12" });
        // The group is attached only to events captured after this call, so the first event has no
        // groups.
        service.SetGroup("company", "Acme", new Dictionary<string, string> { ["application_version"] = "1.0" });
        service.Capture("solve_finished");
        service.FlushAsync().Wait();
        service.Dispose();
        // A capture after Dispose does not reach the client.
        service.Capture("after_dispose");

        Assert.Equal(new[] { "solve_started", "solve_finished" }, client.CapturedEvents.Select(e => e.EventName));
        var first = client.CapturedEvents[0];
        Assert.Equal((id, "A12"), (first.DistinctId, (string)first.Properties["plan"]));
        Assert.Empty(first.Groups);
        var second = client.CapturedEvents[1];
        // Events go out with SendFeatureFlags off.
        Assert.Equal(("Acme", false), (second.Groups["company"], second.SendFeatureFlags));
        var group = client.GroupIdentities.Single();
        Assert.Equal(("company", "Acme", "1.0"), (group.GroupType, group.GroupKey.ToString(), (string)group.Properties["application_version"]));
        // The single explicit flush is counted, and Dispose marks the client disposed.
        Assert.Equal((1, true), (client.FlushCount, client.IsDisposed));
    }
}
