using System;

namespace ClientExam
{
    public class StatusUpdateEventArgs : EventArgs
    {
        public string[] args;
        public StatusUpdateEventArgs(string[] a) { args = a; }
    }

    public class DeployEventArgs : EventArgs
    {
        public uint examID;
        public DeployEventArgs(uint id) { examID = id; }
    }
}
