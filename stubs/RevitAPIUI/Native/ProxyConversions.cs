// Stand-in for the host side of 010's public/proxy converters: the public API objects of this
// stand-in are not backed by host proxies, so asking one for its proxy gives none (null), and the
// nint pointer helper that 010's native layer calls.
internal static class ProxyConversions
{
    /// <summary>The host proxy behind a public API object: none here.</summary>
    internal static dynamic getProxy(this object publicObject) => null;

    internal static unsafe void* ToPointer(this nint value) => (void*)value;
}
