/*
 * Numbers BitLocker encryption methods from 0 to 7, with UNKNOWN set apart as -1.
 */
namespace SecurityCenterReader
{
    public enum WMIBitLockerEncryptionMethods
    {
        /// <summary>
        /// Members after AES_128_WITH_DIFFUSER take the next values, so XTS_AES_256 equals 7.
        /// </summary>
        NONE = 0,
        AES_128_WITH_DIFFUSER = 1,
        AES_256_WITH_DIFFUSER,
        AES_128,
        AES_256,
        HARDWARE_ENCRYPTION,
        XTS_AES_128,
        XTS_AES_256,
        UNKNOWN = -1,
    }
}
