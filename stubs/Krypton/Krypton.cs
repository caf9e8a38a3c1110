// Stand-in for the Krypton toolkit (ComponentFactory.Krypton.Toolkit): each control the designers use is
// the plain WinForms control underneath, with the Krypton members they set (Values.Text, palette, borders).
using System.ComponentModel;
using System.Windows.Forms;

namespace ComponentFactory.Krypton.Toolkit
{
    // The Values block of a Krypton control; its Text is the control's text.
    public class ControlValues
    {
        readonly Control owner;
        public ControlValues(Control owner) { this.owner = owner; }
        public string Text { get { return owner.Text; } set { owner.Text = value; } }
    }

    public class KryptonLabel : Label
    {
        public KryptonLabel() { Values = new ControlValues(this); AutoSize = true; }
        public ControlValues Values { get; }
    }

    public class KryptonButton : Button
    {
        public KryptonButton() { Values = new ControlValues(this); }
        public ControlValues Values { get; }
    }

    public class KryptonCheckBox : CheckBox
    {
        public KryptonCheckBox() { Values = new ControlValues(this); AutoSize = true; }
        public ControlValues Values { get; }
    }

    // Radio buttons sharing a parent exclude each other, as WinForms' do.
    public class KryptonRadioButton : RadioButton
    {
        public KryptonRadioButton() { Values = new ControlValues(this); AutoSize = true; }
        public ControlValues Values { get; }
    }

    public class KryptonRichTextBox : RichTextBox { }

    // A split container whose panels are Krypton panels (ISupportInitialize), filling the WinForms split panels.
    public class KryptonSplitContainer : SplitContainer, ISupportInitialize
    {
        public KryptonSplitContainer()
        {
            base.Panel1.Controls.Add(Panel1);
            base.Panel2.Controls.Add(Panel2);
        }
        public new KryptonSplitterPanel Panel1 { get; } = new KryptonSplitterPanel();
        public new KryptonSplitterPanel Panel2 { get; } = new KryptonSplitterPanel();
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public class KryptonSplitterPanel : Panel, ISupportInitialize
    {
        public KryptonSplitterPanel() { Dock = DockStyle.Fill; }
        void ISupportInitialize.BeginInit() { }
        void ISupportInitialize.EndInit() { }
    }

    public enum PaletteMode { Office2010Silver }

    public class KryptonDataGridView : DataGridView
    {
        public bool HideOuterBorders { get { return BorderStyle == BorderStyle.None; } set { BorderStyle = value ? BorderStyle.None : BorderStyle.FixedSingle; } }
        public PaletteMode PaletteMode { get; set; }
    }

    public class KryptonDataGridViewTextBoxColumn : DataGridViewTextBoxColumn { }

    public class KryptonContextMenu : Component { }
}
