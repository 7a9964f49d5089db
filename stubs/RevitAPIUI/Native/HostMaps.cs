// Stand-in for the Revit host's public/proxy type maps that 010's converters use: which public API
// class wraps which proxy type, and the factory that makes the public object for a proxy. The
// registrations 010 makes are kept; a lookup finds the factory registered for the proxy's type.
using System;
using System.Collections.Generic;

internal static class PublicAPIRuntimeMap
{
    internal delegate object PublicAPICreator(object proxy);

    private static readonly Dictionary<Type, PublicAPICreator> creators = new Dictionary<Type, PublicAPICreator>();

    internal static void registerPublicRuntimeMap(Type proxyType, PublicAPICreator creator) { creators[proxyType] = creator; }

    /// <summary>The factory registered for the proxy's type or its nearest base type; null for none.</summary>
    internal static PublicAPICreator getPublicAPICreator(object proxy)
    {
        for (var t = proxy?.GetType(); t != null; t = t.BaseType)
            if (creators.TryGetValue(t, out var c)) return c;
        return null;
    }
}

internal static class PublicAPITypeMap
{
    private static readonly Dictionary<Type, Type> proxyOf = new Dictionary<Type, Type>();
    internal static void registerPublicTypeMap(Type publicType, Type proxyType) { proxyOf[publicType] = proxyType; }
    internal static Type getProxyType(Type publicType) => proxyOf.TryGetValue(publicType, out var t) ? t : null;
}

/// <summary>An add-in loading error as the host reports it.</summary>
internal class AddInError
{
    internal enum ErrorType
    {
        Unknown, FileDoesNotExist, InvalidApplication, ApplicationNotInitialized, ApplicationTooNew, InvalidCommand,
        CommandNotInitialized, CommandError, CommandTooNew, FailedException, InvalidPage, PageNotInitialized,
        PermissionDenied, MissingResource, InvalidResource
    }
}

/// <summary>A native object that counts references to itself.</summary>
internal struct ReferenceableClass
{
    internal struct ProxyHolder { }
}
