/*
 * Root of the serialized result, holding the virtual machine flag, the products, and errors and
 * log entries written as Message and LogEntry items.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class Data
    {
        [XmlElement("IVirtualMachine")]
        public VirtualMachine VirtualMachine { get; set; }

        public List<Product> Products { get; set; }

        [XmlArrayItem("Message")]
        public List<string> Errors { get; set; }

        [XmlArrayItem("LogEntry")]
        public List<string> LogEntries { get; set; }
    }
}
