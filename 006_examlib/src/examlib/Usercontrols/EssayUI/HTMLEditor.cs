/*
 * Empty user control that only creates a component container and turns off automatic scaling, and
 * adds no editing behaviour of its own.
 */
using System.Windows.Forms;

namespace examlib.UserControls.EssayUI
{
    public class HTMLEditor : UserControl
    {
        private System.ComponentModel.IContainer components = null;

        public HTMLEditor()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
        }
    }
}
