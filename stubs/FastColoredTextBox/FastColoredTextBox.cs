// Stand-in for FastColoredTextBox (FastColoredTextBoxNS): a plain multi-line WinForms text box that keeps
// its language (no colouring) and its IsChanged flag, and the autocomplete types DynamicCollection builds on.
using System.Drawing;
using System.Windows.Forms;

namespace FastColoredTextBoxNS
{
    public enum Language { Custom, Lua, JSON }

    public class FastColoredTextBox : TextBox
    {
        public FastColoredTextBox()
        {
            Multiline = true;
            AcceptsTab = true;
            WordWrap = false;
            ScrollBars = ScrollBars.Both;
            Font = new Font(FontFamily.GenericMonospace, 10f);
        }

        public Language Language { get; set; }

        // Set by every change of the text, cleared by the caller.
        public bool IsChanged { get; set; }

        protected override void OnTextChanged(System.EventArgs e)
        {
            IsChanged = true;
            base.OnTextChanged(e);
        }
    }

    // The text being completed.
    public class Range
    {
        public string Text { get; set; }
    }

    public class AutocompleteMenu
    {
        public Range Fragment { get; } = new Range();
    }

    public class AutocompleteItem
    {
        public AutocompleteItem(string text) { Text = text; }
        public string Text { get; set; }
        public string ToolTipTitle { get; set; }
        public string ToolTipText { get; set; }
    }

    public class MethodAutocompleteItem : AutocompleteItem
    {
        public MethodAutocompleteItem(string text) : base(text) { }
    }
}
