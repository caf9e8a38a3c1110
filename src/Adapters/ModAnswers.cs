/*
 * Finds, once per assembly, a static class whose simple name is TypeName, and looks up on it four
 * optional public static methods that take a section and key and return a string. The result is
 * cached, including when there is no such class. For then calls each method that was found for one
 * setting, and turns the answers into a ModAnswer. A call that throws counts as no answer.
 */
using System.Reflection;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// Reads the answers a mod gives about its own settings through a type of its own.
/// </summary>
/// <remarks>
/// Every value is a string, because a string is something every version of every mod can
/// return.
/// </remarks>
internal sealed class ModAnswers
{
    /// <summary>The name of the type a mod carries to give its answers.</summary>
    public const string TypeName = "ModManagerAnswers";

    /// <summary>The two parameters every answer method takes: the section and the key.</summary>
    private static readonly System.Type[] SectionAndKey = { typeof(string), typeof(string) };

    private readonly Action<string> _log;
    /// <summary>
    /// Keys have the form guid/method/section/key, so each failing combination reaches the log only
    /// the first time.
    /// </summary>
    private readonly HashSet<string> _reported = new();
    /// <summary>
    /// A null value records that the assembly has no such type, so its types are searched only
    /// once.
    /// </summary>
    private readonly Dictionary<Assembly, Methods?> _byAssembly = new();

    /// <param name="log">Told when a mod's answer method throws.</param>
    public ModAnswers(Action<string> log)
    {
        _log = log;
    }

    /// <summary>
    /// What the mod in that assembly says about that key, or <see cref="ModAnswer.None"/>
    /// when it carries no such type. A mod may carry a partial one: any method it does not
    /// leave is simply not the mod's opinion, and the answer for that key is nothing.
    /// </summary>
    public ModAnswer For(string guid, Assembly assembly, string section, string key, bool withEntries = false)
    {
        var methods = MethodsOf(assembly);
        if (methods is null) return ModAnswer.None;

        // Only the problem answer keeps its flag: a Problem method that returns null still gives
        // hasProblem true with no text.
        var (hasProblem, problem) = Ask(guid, methods.Problem, section, key);
        var blank = Ask(guid, methods.Blank, section, key).Answer;
        var blankNote = Ask(guid, methods.BlankNote, section, key).Answer;
        // When withEntries is false, the Entries method is never invoked and the entries are an
        // empty array.
        var entries = !withEntries
            ? Array.Empty<ListEntry>()
            : ListEntries.Parse(Ask(guid, methods.Entries, section, key).Answer);

        // Problem and note texts that are null or whitespace become null, but the blank is only
        // trimmed, so "  " becomes an empty string rather than null.
        return new ModAnswer(hasProblem, Words(problem), blank?.Trim(), Words(blankNote))
        {
            Entries = entries,
        };
    }

    private static Description? Words(string? text) =>
        string.IsNullOrWhiteSpace(text) ? null : Wording.SplitDescription(text!);

    /// <returns>Whether the mod gave an answer, and what it is. A method that threw counts as no answer at all.</returns>
    private (bool HasAnswer, string? Answer) Ask(string guid, MethodInfo? method, string section, string key)
    {
        if (method is null) return (false, null);

        try
        {
            // Static methods take a null target; the two arguments follow the order in
            // SectionAndKey.
            return (true, method.Invoke(null, new object?[] { section, key }) as string);
        }
        catch (Exception exception)
        {
            // Invoke wraps the mod's own exception in a TargetInvocationException, so the inner
            // one is logged when present.
            var cause = exception is TargetInvocationException { InnerException: { } inner } ? inner : exception;

            if (_reported.Add(guid + "/" + method.Name + "/" + section + "/" + key))
                _log(guid + " " + TypeName + "." + method.Name + " failed for " + section + "." + key + ", so it is not used: " + cause);

            return (false, null);
        }
    }

    /// <returns>The methods, or <c>null</c> when the assembly has no such type.</returns>
    private Methods? MethodsOf(Assembly assembly)
    {
        if (_byAssembly.TryGetValue(assembly, out var methods)) return methods;

        // Reflection reports a static class as both abstract and sealed. Only the simple name is
        // compared, so the first match in any namespace wins.
        var type = TypesOf(assembly).FirstOrDefault(type => type.Name == TypeName && type.IsAbstract && type.IsSealed);
        methods = type is null
            ? null
            : new Methods(Method(type, "Problem"), Method(type, "Blank"), Method(type, "BlankNote"), Method(type, "Entries"));

        _byAssembly[assembly] = methods;
        return methods;
    }

    /// <summary>An <c>internal</c> method is not one, and a method that returns something else cannot be an answer.</summary>
    private static MethodInfo? Method(Type type, string name)
    {
        // Only an exact (string, string) signature matches, so an overload with other parameters
        // is ignored.
        var method = type.GetMethod(name, BindingFlags.Public | BindingFlags.Static, null, SectionAndKey, null);
        return method is not null && method.ReturnType == typeof(string) ? method : null;
    }

    /// <summary>The assembly's types; when some of them fail to load, the ones that did.</summary>
    private static IEnumerable<Type> TypesOf(Assembly assembly)
    {
        try
        {
            return assembly.GetTypes();
        }
        catch (ReflectionTypeLoadException exception)
        {
            // Types that failed to load appear as null in this array and are skipped.
            return exception.Types.Where(type => type is not null).Select(type => type!);
        }
    }

    /// <summary>The four methods a mod may give.</summary>
    private sealed record Methods(
        MethodInfo? Problem,
        MethodInfo? Blank,
        MethodInfo? BlankNote,
        MethodInfo? Entries);
}
