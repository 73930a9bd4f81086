/*
 * Reads Windows Update Agent information through the given FileQuerier, with a log entry before
 * and after, and returns GetWuaInfo's Product unchanged.
 */
using System;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Files;
using SecurityCenterReader.Xml;

namespace SecurityCenterReader.Utils 
{
    /// <summary> 
    /// A class to retrieve Windows Update Agent Version information
    /// </summary>
    public class WindowsUpdateAgentInfoReader 
    {
        public Product ReadInfo(Data securityCenterResult, FileQuerier fileQuerier)
        {
            string infoStart = string.Format("{0}Retrieving Windows Update Agent information from Windows", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            // All lookup work happens in FileQuerier; this class adds only the logging.
            var wua = fileQuerier.GetWuaInfo();
            infoStart = string.Format("{0} Retrieved  Windows Update Agent from Windows", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            return wua;
        }
    }
}
