using System;
using System.Windows.Forms;

namespace ServerApp
{
    public static class UIExtensions
    {
        public static void UpdateUI(this Control invokingControl, Action updateAction)
        {
            try
            {
                if (invokingControl.InvokeRequired)
                {
                    invokingControl.Invoke(updateAction);
                }
                else
                {
                    updateAction();
                }               
            }
            catch (Exception)
            {
            }
        }
    }
}
