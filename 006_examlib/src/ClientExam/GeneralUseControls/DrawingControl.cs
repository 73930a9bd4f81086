/*
 * Turns a control's painting off and on with the Win32 WM_SETREDRAW message; resuming also
 * refreshes the control so changes made while suspended appear.
 */
namespace ClientExam.GeneralUseControls
{
    using WindowsApi;
    class DrawingControl
    {
        const int WM_SETREDRAW = 11; 
        public static void SuspendDrawing(System.Windows.Forms.Control parent)
        {
            User32.SendMessage(parent.Handle, WM_SETREDRAW, System.IntPtr.Zero, System.IntPtr.Zero);
        }

        public static void ResumeDrawing(System.Windows.Forms.Control parent)
        {
            User32.SendMessage(parent.Handle, WM_SETREDRAW, new System.IntPtr(1), System.IntPtr.Zero);
            parent.Refresh();
        }
    }
}
