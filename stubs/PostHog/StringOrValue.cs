// Stand-in for PostHog.Json.StringOrValue<T> of the PostHog .NET client: a JSON value that is either text or a T.
namespace PostHog.Json;

public readonly struct StringOrValue<T>
{
    public StringOrValue(string? text) { String = text; Value = default!; IsString = true; }

    public StringOrValue(T value) { String = null; Value = value; IsString = false; }

    public string? String { get; }
    public T Value { get; }
    public bool IsString { get; }

    public static implicit operator StringOrValue<T>(string? text) => new(text);

    public static implicit operator StringOrValue<T>(T value) => new(value);

    public override string ToString() => IsString ? String ?? "" : Value?.ToString() ?? "";
}
