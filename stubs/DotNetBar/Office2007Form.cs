// Stands in for DevComponents.DotNetBar.Office2007Form: a plain Form; EnableGlass is kept as a value.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class Office2007Form : Form
    {
        public bool EnableGlass { get; set; } = true;
    }
}
