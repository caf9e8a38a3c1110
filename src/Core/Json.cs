/*
 * Reads one property of a JSON object, returning an empty sequence or null instead of throwing
 * when the element is not an object, the property is absent, or its kind differs.
 */
using System.Globalization;
using System.Text.Json;

namespace ModManager.Core;

/// <summary>
/// Reads values out of Nexus's JSON without trusting that every field is
/// present or has the expected type.
/// </summary>
internal static class Json
{
    public static IEnumerable<JsonElement> ArrayOf(JsonElement item, string name) =>
        item.ValueKind is JsonValueKind.Object && item.TryGetProperty(name, out var value) &&
        value.ValueKind is JsonValueKind.Array
            ? value.EnumerateArray().ToList()
            : [];

    /// <summary>
    /// An empty string gives null, but a whitespace-only string is non-empty and comes back as ""
    /// after trimming.
    /// </summary>
    public static string? StringOf(JsonElement item, string name) =>
        item.ValueKind is JsonValueKind.Object && item.TryGetProperty(name, out var value) &&
        value.ValueKind is JsonValueKind.String && value.GetString() is { Length: > 0 } text
            ? text.Trim()
            : null;

    /// <summary>Nexus's ids come back as numbers or as their decimal text, depending on the endpoint.</summary>
    public static int? IntOf(JsonElement item, string name)
    {
        if (item.ValueKind is not JsonValueKind.Object || !item.TryGetProperty(name, out var value))
        {
            return null;
        }

        // NumberStyles.None accepts plain digits only. "42" gives 42, while " 42", "-1" and "+3"
        // give null. So do fractions and numbers outside the int range.
        return value.ValueKind switch
        {
            JsonValueKind.Number when value.TryGetInt32(out var number) => number,
            JsonValueKind.String when int.TryParse(value.GetString(), NumberStyles.None, CultureInfo.InvariantCulture, out var number) => number,
            _ => null,
        };
    }
}
