namespace WindowsApi.Structs
{
    public enum WindowStyle
    {
        GWL_EXSTYLE = -20,
    }

    public enum ExtendedWindowStyle : uint
    {
        WS_EX_APPWINDOW = 0x00040000,
        WS_EX_TOOLWINDOW = 0x00000080,
    }
}
