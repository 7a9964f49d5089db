// Stand-in for PostHog.GroupCollection of the PostHog .NET client: the groups (type -> key) an event belongs to.
using System.Collections;
using System.Collections.Generic;

namespace PostHog;

public class GroupCollection : IEnumerable<KeyValuePair<string, string>>
{
    private readonly Dictionary<string, string> groups = new();

    /// <summary>A second key for the same type replaces the first.</summary>
    public void Add(string groupType, string groupKey) => groups[groupType] = groupKey;

    public IEnumerator<KeyValuePair<string, string>> GetEnumerator() => groups.GetEnumerator();

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}
