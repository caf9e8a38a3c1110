/*
 * Records that describe how mods patch game methods, from one mod's use of a method up to every
 * method a mod shares with others, each with a risk level. SharedMethod and PatchOverlap hold
 * lists, so they replace the default record equality with element-by-element comparison.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core;

/// <summary>One mod's use of a patched method: the patcher and how firing matters.</summary>
public sealed record PatchUse(
    string Guid,
    PatchEffect Effect,
    int Order = 0,
    bool ChecksSkip = false);

/// <summary>A method patched by two or more mods — the seam where they may collide.</summary>
public sealed record PatchedMethod(
    string Method,
    IReadOnlyList<PatchUse> Uses);

/// <summary>
///     One method that two mods both patch, with the risk of the combination.
/// </summary>
public sealed record SharedMethod(
    string Method,
    PatchRisk Risk,
    IReadOnlyList<PatchEffect> Mine,
    IReadOnlyList<PatchEffect> Theirs,
    ClashReason Reason = ClashReason.None,
    string LastWord = null)
{
    /// <summary>
    /// Lists are compared with SequenceEqual, so separately built lists with the same effects in
    /// the same order count as equal; a different order does not.
    /// </summary>
    public bool Equals(SharedMethod other)
    {
        return other is not null &&
               Method == other.Method &&
               Risk == other.Risk &&
               Mine.SequenceEqual(other.Mine) &&
               Theirs.SequenceEqual(other.Theirs) &&
               Reason == other.Reason &&
               LastWord == other.LastWord;
    }

    /// <summary>
    /// Hashing only Method stays consistent with Equals, because equal instances always share
    /// Method.
    /// </summary>
    public override int GetHashCode()
    {
        return Method.GetHashCode();
    }

    /// <summary>Just the method name — no parameter list.</summary>
    public string Name
    {
        get
        {
            // "Update(float)" gives i = 6 and returns "Update". A missing '(' (-1) or a leading
            // one (0) returns the whole string.
            var i = Method.IndexOf( '(' );
            return i > 0 ? Method[ ..i ] : Method;
        }
    }
}

/// <summary>Every patch one mod contributes to the install, and how serious meeting another is.</summary>
public sealed record PatchOverlap(
    string Guid,
    PatchRisk Risk,
    IReadOnlyList<SharedMethod> Methods)
{
    /// <summary>
    /// SequenceEqual applies SharedMethod's own Equals to each entry.
    /// </summary>
    public bool Equals(PatchOverlap other)
    {
        return other is not null &&
               Guid == other.Guid &&
               Risk == other.Risk &&
               Methods.SequenceEqual(other.Methods);
    }

    /// <summary>
    /// Only Guid is hashed, which equal instances always share.
    /// </summary>
    public override int GetHashCode()
    {
        return Guid.GetHashCode();
    }
}
