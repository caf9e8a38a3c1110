/*
 * An immutable record of one log line: level, source, text.
 */
namespace ModManager.Core;

public sealed record LoggedEvent(ProblemLevel Level, string Source, string Text);
