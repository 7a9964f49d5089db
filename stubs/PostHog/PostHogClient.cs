// Stand-in for PostHog.PostHogClient of the PostHog .NET client. It keeps every event and group
// identification it is given in memory and sends nothing to any host.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Options;
using PostHog.Json;

namespace PostHog;

/// <summary>One event handed to Capture.</summary>
public sealed class CapturedEvent
{
    /// <summary>
    /// Each Capture or GroupIdentifyAsync call is kept as a CapturedEvent or GroupIdentity holding
    /// its own copy of the properties, so later changes by the caller do not alter it. Unlike the
    /// PostHog client, which queues events and sends them in batches, FlushAsync only counts calls,
    /// and Dispose only sets a flag that makes later calls throw ObjectDisposedException.
    /// </summary>
    public CapturedEvent(string distinctId, string eventName, IReadOnlyDictionary<string, object?> properties,
        IReadOnlyDictionary<string, string> groups, bool sendFeatureFlags)
    {
        DistinctId = distinctId;
        EventName = eventName;
        Properties = properties;
        Groups = groups;
        SendFeatureFlags = sendFeatureFlags;
    }

    public string DistinctId { get; }
    public string EventName { get; }
    public IReadOnlyDictionary<string, object?> Properties { get; }
    public IReadOnlyDictionary<string, string> Groups { get; }
    public bool SendFeatureFlags { get; }
}

/// <summary>One call of GroupIdentifyAsync.</summary>
public sealed class GroupIdentity
{
    public GroupIdentity(string groupType, StringOrValue<int> groupKey, IReadOnlyDictionary<string, object?> properties)
    {
        GroupType = groupType;
        GroupKey = groupKey;
        Properties = properties;
    }

    public string GroupType { get; }
    public StringOrValue<int> GroupKey { get; }
    public IReadOnlyDictionary<string, object?> Properties { get; }
}

public class PostHogClient : IDisposable
{
    private readonly List<CapturedEvent> events = new();
    private readonly List<GroupIdentity> groupIdentities = new();

    public PostHogClient(IOptions<PostHogOptions> options)
    {
        Options = options?.Value ?? throw new ArgumentNullException(nameof(options));
    }

    public PostHogOptions Options { get; }
    public IReadOnlyList<CapturedEvent> CapturedEvents => events;
    public IReadOnlyList<GroupIdentity> GroupIdentities => groupIdentities;
    public int FlushCount { get; private set; }
    public bool IsDisposed { get; private set; }

    public bool Capture(string distinctId, string eventName, Dictionary<string, object?>? properties)
        => Capture(distinctId, eventName, properties, null, false);

    public bool Capture(string distinctId, string eventName, Dictionary<string, object?>? properties, GroupCollection? groups, bool sendFeatureFlags)
    {
        ThrowIfDisposed();
        events.Add(new CapturedEvent(distinctId, eventName,
            new Dictionary<string, object?>(properties ?? new Dictionary<string, object?>()),
            (groups ?? new GroupCollection()).ToDictionary(g => g.Key, g => g.Value),
            sendFeatureFlags));
        return true;
    }

    public Task<bool> GroupIdentifyAsync(string type, StringOrValue<int> key, Dictionary<string, object?>? properties, CancellationToken cancellationToken)
    {
        ThrowIfDisposed();
        cancellationToken.ThrowIfCancellationRequested();
        groupIdentities.Add(new GroupIdentity(type, key, new Dictionary<string, object?>(properties ?? new Dictionary<string, object?>())));
        return Task.FromResult(true);
    }

    /// <summary>Nothing is queued for sending, so a flush only counts.</summary>
    public Task FlushAsync()
    {
        ThrowIfDisposed();
        FlushCount++;
        return Task.CompletedTask;
    }

    public void Dispose() => IsDisposed = true;

    private void ThrowIfDisposed()
    {
        if (IsDisposed) throw new ObjectDisposedException(nameof(PostHogClient));
    }
}
