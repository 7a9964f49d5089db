/*
 * Wraps a PostHog client bound to one locally persisted distinct ID, sending events and group
 * identifications. SetGroup stores a group type and key that each later Capture attaches until
 * SetGroup is called again. Every public method catches and discards all exceptions, so telemetry
 * failures do not reach callers.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using PostHog;
using PostHog.Json;

namespace GarbeRen.PostHog;

public class PostHogService : IDisposable
{
    private readonly PostHogClient _client;
    private readonly string _distinctId;
    /// <summary>
    /// Both stay null until SetGroup runs, and Capture attaches a group only when both are
    /// non-empty.
    /// </summary>
    private string? _groupType;
    private string? _groupKey;

    public PostHogService(string apiKey, string host)
    {
        var options = new PostHogOptions
        {
            ProjectApiKey = apiKey,
            HostUrl = new Uri(host),
        };
        _client = new PostHogClient(Microsoft.Extensions.Options.Options.Create(options));
        // Reads or creates the ID file, so constructing the service touches disk.
        _distinctId = DistinctIdProvider.GetOrCreateDistinctId();
    }

    public void Capture(string eventName, Dictionary<string, string>? properties = null)
    {
        try
        {
            // Copies the values into the object-valued dictionary that the client API takes.
            var props = new Dictionary<string, object?>();
            if (properties is not null)
            {
                foreach (var kv in properties)
                    props[kv.Key] = kv.Value;
            }

            if (!string.IsNullOrEmpty(_groupType) && !string.IsNullOrEmpty(_groupKey))
            {
                var groups = new GroupCollection();
                groups.Add(_groupType!, _groupKey!);
                _client.Capture(_distinctId, eventName, props, groups, false);
            }
            else
            {
                _client.Capture(_distinctId, eventName, props);
            }
        }
        catch (Exception)
        {
        }
    }

    public void SetGroup(string groupType, string groupKey, Dictionary<string, string>? groupProperties = null)
    {
        try
        {
            // Stored before the client call, so later Captures use this group even if
            // identification throws.
            _groupType = groupType;
            _groupKey = groupKey;

            var props = new Dictionary<string, object?>();
            if (groupProperties is not null)
            {
                foreach (var kv in groupProperties)
                    props[kv.Key] = kv.Value;
            }

            _client.GroupIdentifyAsync(groupType, (StringOrValue<int>)groupKey, props, CancellationToken.None);
        }
        catch (Exception)
        {
        }
    }

    public async Task FlushAsync()
    {
        try
        {
            await _client.FlushAsync().ConfigureAwait(false);
        }
        catch (Exception)
        {
        }
    }

    public void Dispose()
    {
        try
        {
            _client?.Dispose();
        }
        catch (Exception)
        {
        }
    }
}
