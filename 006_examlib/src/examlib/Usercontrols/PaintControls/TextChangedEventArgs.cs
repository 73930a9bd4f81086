using System;

namespace examlib.UserControls.PaintControls
{
    public class TextChangedEventArgs : EventArgs
    {
        public string text;
        public TextChangedEventArgs(string t) { text = t; }
    }
}
