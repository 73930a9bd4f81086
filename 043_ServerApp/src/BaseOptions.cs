/*
 * Base for option objects that raise PropertyChanged through a public method; nothing happens when
 * no handler is subscribed.
 */
using System.ComponentModel;

namespace ServerApp
{
    public class BaseOptions : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        public void InvokePropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged == null) return;
            PropertyChanged(this, e);
        }
    }
}
