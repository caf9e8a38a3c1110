/*
 * Computes lowercase hex SHA-256 in the form the index's hashes must take, from bytes or from a
 * stream. Mismatch uses it to check a downloaded archive against its IndexRelease.
 */
using System.Security.Cryptography;

namespace ModManager.Core;

/// <summary>Lowercase SHA-256 of a byte sequence, as the wiki's index writes it.</summary>
public static class Sha256Text
{
    public static string Of(byte[] bytes)
    {
        using var hash = SHA256.Create();
        return Convert.ToHexString(hash.ComputeHash(bytes)).ToLowerInvariant();
    }

    /// <summary>The same, streamed, for a file that should not be held twice.</summary>
    public static string Of(Stream stream)
    {
        using var hash = SHA256.Create();
        return Convert.ToHexString(hash.ComputeHash(stream)).ToLowerInvariant();
    }

    /// <summary>
    /// How a downloaded file fails to be the one the index describes, by size
    /// or by hash, or null when it is.
    /// </summary>
    public static string? Mismatch(byte[] download, IndexRelease release)
    {
        // Size is compared first, so a truncated download is reported by its byte count without
        // being hashed.
        if (download.Length != release.Size)
        {
            return $"the wiki's copy is {download.Length} bytes, and the index says {release.Size}";
        }

        // Plain equality is enough because both sides are lowercase hex.
        return Of(download) != release.Sha256 ? "the wiki's copy does not match the SHA-256 in the index" : null;
    }
}
