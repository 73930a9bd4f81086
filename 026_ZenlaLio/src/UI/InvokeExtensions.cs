/*
 * Runs a delegate on the thread that owns a control, going through a blocking Invoke only when
 * called from another thread.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace ZenlaLio.UI
{
    public static class InvokeExtensions
    {
        public static void InvokeIfRequired(this ISynchronizeInvoke control, MethodInvoker action)
        {
            if (control.InvokeRequired)
            {
                control.Invoke(action, new object[0]);
            }
            else
            {
                action();
            }
        }
    }
}
