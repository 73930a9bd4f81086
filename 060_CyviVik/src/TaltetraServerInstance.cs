namespace CyviVik
{
    /// <summary>The one server of the process, as the service program and the web endpoint reach it.</summary>
    public static class TaltetraServerInstance
    {
        public static TaltetraServer TaltetraServer { get; } = new TaltetraServer();
    }
}
