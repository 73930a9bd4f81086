using System;
using System.Windows.Forms;

namespace examlib.UserControls
{
    /// <summary>A time in seconds, shown and typed as h:mm:ss, stepping by a minute.</summary>
    public class TimeBox : NumericUpDown
    {
        public TimeBox()
        {
            Increment = 60;
            Maximum = 24 * 60 * 60;
        }

        protected override void UpdateEditText()
        {
            ChangingText = true;
            Text = TimeSpan.FromSeconds((double)Value).ToString(@"h\:mm\:ss");
            ChangingText = false;
            UserEdit = false;
        }

        protected override void ValidateEditText()
        {
            TimeSpan ts;
            bool parsed = TimeSpan.TryParse(Text, out ts);
            UserEdit = false;
            if (parsed)
                Value = Math.Max(Minimum, Math.Min(Maximum, (decimal)ts.TotalSeconds));
            UpdateEditText();
        }
    }
}
