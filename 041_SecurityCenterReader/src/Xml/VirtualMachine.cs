/*
 * Holds the single integer flag IsMachineVirtual.
 */
using System.Xml.Serialization;

namespace SecurityCenterReader.Xml
{
    [System.Serializable]
    public class VirtualMachine
    {
        public int IsMachineVirtual { get; set; }
    }    
}
