/*
 * Holds two closed sets of outcome records, one for update-check states and one for web-request
 * results, where each case is a nested sealed record compared by value.
 */
namespace ModManager.Core
{
    public abstract record UpdateState
    {
        /// <summary>
        /// The constructor is private, so only the nested records can derive from it, and code that
        /// matches on them knows no other case exists.
        /// </summary>
        private UpdateState() { }

        public sealed record NotChecked : UpdateState;
        public sealed record Checking : UpdateState;

        public sealed record UpToDate(string Tag) : UpdateState;
        public sealed record Available(string Tag, NotesState Notes) : UpdateState;
        public sealed record NoReleases : UpdateState;

        public sealed record Failed(string Reason) : UpdateState;

        public sealed record Unreadable(string Tag) : UpdateState;
    }

    public abstract record HttpAnswer
    {
        private HttpAnswer() { }

        public sealed record Answered(int Status, string Location, string Body) : HttpAnswer;
        public sealed record Unreachable(string Reason) : HttpAnswer;
    }
}
