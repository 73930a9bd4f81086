using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using log4net;
using WindowsApi;
using WindowsApi.Structs;

namespace Client.CloudBroadcast
{
    public class CloudBroadcastView : Form,  ICloudBroadcastView, IDisposable
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public ICloudBroadcastSession Model { get; }
        private PictureBox _pictureBox;
        private bool _closed;
        private readonly KeyboardBlocker _keyboardBlocker;
        private bool _stopped;

        public CloudBroadcastView(ICloudBroadcastSession model)
        {
            Model = model;
            model.ImageReceived += ImageReceivedEvent;
            _keyboardBlocker = new KeyboardBlocker();
        }

        private void ImageReceivedEvent(object sender, ImageEventArgs e)
        {
            Invoke(new Action(() => { RedisplayPicture(e.Image, e.ImageSize); }));
        }

        private void RedisplayPicture(byte[] bytes, int size)
        {
            try
            {
                _pictureBox.Image = Image.FromStream(new MemoryStream(bytes, 0, size));
                _pictureBox.Refresh();
            }
            catch (Exception)
            {
                Log.ErrorFormat("Failed to render image, message size: {0}", size);
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            _pictureBox = new PictureBox
            {
                Dock = DockStyle.Fill,
                SizeMode = PictureBoxSizeMode.Zoom
            };

            Controls.Add(_pictureBox);

            FormBorderStyle = FormBorderStyle.None;
            WindowState = FormWindowState.Normal;
            Location = new Point(0, 0);

            var screen = Screen.FromHandle(Handle);
            Size = new Size(screen.Bounds.Width, screen.Bounds.Height);

            Cursor.Hide();

            _keyboardBlocker.HookKeyboard();

            var windowHandle = Handle;

            // Obscure this window to the Task Manager process list, and our ALT-TAB popup
            var exStyle = User32.GetWindowLong(windowHandle, (int) WindowStyle.GWL_EXSTYLE);
            var intPtr = exStyle;
            var longstyle = (intPtr.ToInt64() | (long) ExtendedWindowStyle.WS_EX_TOOLWINDOW) &
                            ~((long) ExtendedWindowStyle.WS_EX_APPWINDOW);
            User32.SetWindowLong(windowHandle, (int) WindowStyle.GWL_EXSTYLE, (int) longstyle);

            TopMost = true;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            Cursor.Show();
            base.OnFormClosing(e);
        }

        private void Stop()
        {
            if (!_stopped)
            {
                _keyboardBlocker.UnhookKeyboard();
                _stopped = true;
            }
        }

        void ICloudBroadcastView.Close()
        {
            if (!_closed)
            {
                try
                {
                    _closed = true;
                    Invoke(new Action(Close));
                    Stop();
                }
                catch (Exception e)
                {
                    Log.ErrorFormat("Failed to close the broadcast window: {0}", e);
                }
            }
        }

        void ICloudBroadcastView.Invoke(Action action)
        {
            if (InvokeRequired)
            {
                Invoke(action);
                return;
            }

            action();
        }

        void IDisposable.Dispose()
        {
            Stop();
            base.Dispose();
        }

        void ICloudBroadcastView.Show()
        {
            base.Show();
        }
    }
}
