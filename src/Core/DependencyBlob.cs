/*
 * Turns the raw custom-attribute bytes of a dependency declaration into a DeclaredRelation. The
 * bytes are a two-byte prolog and a guid string, followed by either a version-range string or a
 * 32-bit flags field, depending on isVersionRange. BlobReader walks the array with a single
 * cursor. Each read returns null, rather than reading past the end, when too few bytes remain, so
 * Parse can stop at the first mismatch.
 */
using System.Text;

namespace ModManager.Core;

// Reads the custom-attribute blob of a dependency declaration. The rule is two-sided:
// the format is recognised, and nothing is concluded from bytes that cannot be placed
// with confidence.
public static class DependencyBlob
{
    // Flag bit that marks a soft dependency.
    private const int SoftFlag = 1 << 1;
    private const byte NullString = 0xFF;

    // A blob that does not match the expected shape yields null so the caller falls
    // back. It never yields a relation dressed up as what was actually recorded.
    public static DeclaredRelation? Parse(byte[] blob, bool isVersionRange)
    {
        var reader = new BlobReader(blob);
        if (!reader.ReadProlog()) return null;
        var guid = reader.ReadString();
        // A missing, null-marked or empty guid rejects the whole blob.
        if (string.IsNullOrEmpty(guid)) return null;
        if (isVersionRange)
        {
            var range = reader.ReadString();
            // A version-range declaration is always Needs. A null or empty range is passed on as
            // null.
            return new DeclaredRelation(RelationKind.Needs, guid!, string.IsNullOrEmpty(range) ? null : range);
        }
        var bits = reader.ReadInt32();
        // Fewer than four bytes after the guid gives no relation at all.
        if (bits is not { } recorded) return null;
        // For example, flags 2 or 3 have the soft bit set and give WorksWith, while 0 or 1 give Needs.
        return new DeclaredRelation((recorded & SoftFlag) != 0 ? RelationKind.WorksWith : RelationKind.Needs, guid!);
    }

    private sealed class BlobReader(byte[] blob)
    {
        private int position;

        // The prolog 0x0001 is mandatory.
        public bool ReadProlog()
        {
            if (blob.Length < 2 || blob[0] != 0x01 || blob[1] != 0x00) return false;
            position = 2;
            return true;
        }

        // One marker for null, otherwise a packed length followed by UTF-8 bytes.
        public string? ReadString()
        {
            // Running out of bytes reads as null, which Parse treats as a missing guid.
            if (position >= blob.Length) return null;
            if (blob[position] == NullString)
            {
                position++;
                return null;
            }
            // A length that would run past the end of the array gives null rather than a truncated
            // string.
            if (ReadPackedLength() is not { } length || position + length > blob.Length) return null;
            var value = Encoding.UTF8.GetString(blob, position, length);
            position += length;
            return value;
        }

        public int? ReadInt32()
        {
            if (position + 4 > blob.Length) return null;
            var value = BitConverter.ToInt32(blob, position);
            position += 4;
            return value;
        }

        // Compressed unsigned length: one, two or four bytes, discriminated by the
        // high bits of the first byte.
        private int? ReadPackedLength()
        {
            // ReadString has already checked that position is inside the array, so this first byte
            // exists.
            var first = blob[position];
            if ((first & 0x80) == 0)
            {
                position++;
                return first;
            }
            if ((first & 0xC0) == 0x80)
            {
                if (position + 2 > blob.Length) return null;
                // For example, bytes 0x81 0x02 give (0x01 << 8) | 0x02 = 258.
                var value = ((first & 0x3F) << 8) | blob[position + 1];
                position += 2;
                return value;
            }
            if (position + 4 > blob.Length) return null;
            // Any first byte whose top two bits are both set lands here, and only its low five
            // bits are used. For example, 0xC0 0x00 0x01 0x00 gives 256.
            var full = ((first & 0x1F) << 24) | (blob[position + 1] << 16) | (blob[position + 2] << 8) | blob[position + 3];
            position += 4;
            return full;
        }
    }
}
