namespace SecurityCenterReader.SecurityCenterWmi
{
    public class WMIProductStateFunctions
    {
        // Masks to find the Avg States
        const uint RunningMaskProduct = 0x1000;// Mask to check whether Product is Running or not 
        const uint NotUptoDateMaskProduct = 0x010; // Mask used to check whether the product is Up to date or not.

        // Masks used to determine the Type of Product Available
        const uint FirewallMask = 0x10000; // Firewall(65536)
        const uint AntiVirusMask = 0x40000; // AntiVirus(262144)
        const uint AntiSpyWareMask = 0x80000; // AntiSpyWare(524288)

        /// <summary>
        /// Returns true if the state specified is in firewall mask
        /// </summary>
        /// <param name="productState">ProductState as unsigned integer</param>
        /// <returns></returns>
        public static bool IsFireWall(string productState)
        {
            return GetValueFromMask(productState, FirewallMask);
        }

        /// <summary>
        /// Returns true if the state specified is in anti virus mask
        /// </summary>
        /// <param name="productState">ProductState as unsigned integer</param>
        /// <returns></returns>
        public static bool IsAntivirus(string productState)
        {
            return GetValueFromMask(productState, AntiVirusMask);
        }

        /// <summary>
        /// Returns true if the state specified is in Anti Spyware mask
        /// </summary>
        /// <param name="productState">ProductState as unsigned integer</param>
        /// <returns></returns>
        public static bool IsAntiSpyware(string productState)
        {
            return GetValueFromMask(productState, AntiSpyWareMask);
        }

        /// <summary>
        /// Returns true if the state specified if in the Running mask for products (0x1000)
        /// </summary>
        /// <param name="productState">ProductState as unsigned integer</param>
        /// <returns></returns>
        public static bool IsActive(string productState)
        {
            return GetValueFromMask(productState, RunningMaskProduct);
        }

        /// <summary>
        /// Returns true if the state specified is not in the notUptoDate mask for both AV and AS (0x0010)
        /// </summary>
        /// <param name="productState">ProductState as unsigned integer</param>
        /// <returns></returns>
        public static bool IsUpToDate(string productState)
        {
            uint result;
            return uint.TryParse(productState, out result) && (result & NotUptoDateMaskProduct) == 0;
        }

        /// <summary>
        /// Returns true if the current produc state and mask are true.
        /// </summary>
        /// <param name="productState">3-digit unsigned interger</param>
        /// <param name="enabledMask">unsigned integer of the 0xABCD format specifying a binary mask.</param>
        /// <returns></returns>
        private static bool GetValueFromMask(string productState, uint enabledMask)
        {
            uint result;
            return uint.TryParse(productState, out result) && (result & enabledMask) != 0;
        }
    }
}
