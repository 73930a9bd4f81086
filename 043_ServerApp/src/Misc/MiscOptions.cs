using System.ComponentModel;
using ServerApp.Settings;

namespace ServerApp.Misc
{
    public class MiscOptions : BaseOptions
    {
        private bool _useHardwareLevelDeviceBlocking;
        public bool UseHardwareLevelDeviceBlocking
        {
            get => _useHardwareLevelDeviceBlocking;
            set
            {
                if (value == _useHardwareLevelDeviceBlocking) return;
                _useHardwareLevelDeviceBlocking = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("UseHardwareLevelDeviceBlocking"));
            }
        }

        public MiscOptions()
        {
        }

        public MiscOptions(bool useHardwareLevelDeviceBlocking)
        {
            _useHardwareLevelDeviceBlocking = useHardwareLevelDeviceBlocking;
        }
    }

    public class MiscOptionsController : BaseOptionsController<MiscOptions>
    {
    }
}
