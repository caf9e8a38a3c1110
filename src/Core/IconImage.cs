/*
 * Checks a picture's size and leading bytes, then returns it base64-encoded as a data url. The
 * caller always gets either a url or a problem text, never both.
 */
namespace ModManager.Core;

/// <summary>Icon pictures, checked and embedded as data urls.</summary>
public static class IconImage
{
    public const int MaxBytes = 256 * 1024;

    public const int MaxBannerBytes = 512 * 1024;

    private static readonly byte[] Png = [0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A];
    private static readonly byte[] Jpeg = [0xFF, 0xD8, 0xFF];

    /// <summary>
    /// A picture as a data url, or the reason it will not do as one.
    /// Pictures are small enough to embed, so nothing needs a file nearby.
    /// </summary>
    public static (string Url, string Problem) DataUri(byte[] bytes, int maxBytes = MaxBytes)
    {
        // Size is checked first, so an oversized file reports its size even if it is not a
        // picture. The limit is shown in whole KB by integer division, for example 512 * 1024
        // gives "512 KB".
        if (bytes.Length > maxBytes)
            return (null, $"is larger than {maxBytes / 1024} KB");
        var type = StartsWith(bytes, Png) ? "image/png" : StartsWith(bytes, Jpeg) ? "image/jpeg" : null;
        return type is null
            ? (null, "is not a PNG or JPEG picture")
            : ($"data:{type};base64,{Convert.ToBase64String(bytes)}", null);
    }

    private static bool StartsWith(byte[] bytes, byte[] magic)
    {
        // Input shorter than the signature never matches, so an empty array is rejected.
        if (bytes.Length < magic.Length)
            return false;
        for (var i = 0; i < magic.Length; i++)
        {
            if (bytes[i] != magic[i])
                return false;
        }
        return true;
    }
}
