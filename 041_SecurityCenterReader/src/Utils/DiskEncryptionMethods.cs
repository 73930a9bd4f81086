using System;
using SecurityCenterReader.Xml;
namespace SecurityCenterReader.Utils
{
    public class DiskEncryptionMethods
    {
        // Protection status constants
        private const uint ProtectionStatusOff                                  = 0;
        private const uint ProtectionStatusOn                                   = 1;
        private const uint ProtectionStatusUnknown                              = 2;

        /// <summary>
        /// Adds every known BitLocker encryption method to the supported algorithms of the volume
        /// </summary>
        /// <param name="volume">The disk encryption data to fill</param>
        public static void GetBitLockerSupportedEncryptionMethods(HdEncryption volume)
        {
            foreach (WMIBitLockerEncryptionMethods enumObj in Enum.GetValues(typeof(WMIBitLockerEncryptionMethods)))
            {
                if (enumObj == WMIBitLockerEncryptionMethods.NONE|| 
                    WMIBitLockerEncryptionMethods.UNKNOWN == enumObj)
                {
                    continue;
                }

                var encryption = new Encryption();
                encryption.Name = enumObj.ToString();
                volume.SupportedEncryptionAlgorithmsList.Algorithms.Add(encryption);
            }
        }

        /// <summary>
        /// Maps the protection status from the WMI Security Object Model:
        /// the value ProtectionStatusOn(1) becomes 2 and the value
        /// ProtectionStatusUnknown(2) becomes uint.MaxValue (-1 in the xml schema).
        /// All other values are kept.
        /// </summary>
        /// <param name="protectionStatus"></param>
        public static void ParseProtectionStatus(ref uint protectionStatus)
        {
            if (protectionStatus == ProtectionStatusUnknown)
            {
                protectionStatus = uint.MaxValue;
            }
            else if (protectionStatus == ProtectionStatusOn)
            {
                protectionStatus = ProtectionStatusUnknown;
            }
        }
    }
}
