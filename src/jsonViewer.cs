/*
 * Empty user control that only runs its designer initialization.
 */
using System.Windows.Forms;

namespace ModManager
{
    public partial class jsonViewer : UserControl
    {
        public jsonViewer()
        {
            InitializeComponent();
        }
    }
}
