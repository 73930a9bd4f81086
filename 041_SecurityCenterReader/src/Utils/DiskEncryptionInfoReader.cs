/*
 * Builds a BitLocker disk encryption product from the Win32_EncryptableVolume instances returned
 * by the WMI search. ReadInfo writes log entries and calls GetDiskEncryptionInfo, which picks the
 * encryption namespace for the OS and queries it. Any data that comes back is wrapped in a Product
 * named for BitLocker. MapPropertiesToDiskEncryptionData turns each volume's property collection
 * into an EncryptedLocation, using DiskEncryptionMethods for the supported algorithm list and the
 * protection status mapping, and GetKeyLength for the key size. A failed query gives a null
 * product; a query that succeeds with no volumes still gives a product.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using SecurityCenterReader.SecurityCenterWmi;
using SecurityCenterReader.Xml;
using SecurityCenterReader.WmiClass;

namespace SecurityCenterReader.Utils 
{
    /// <summary> 
    /// A class to retrieve Disk Encryption Products information from MicrosoftVolumeEncryption namespace
    /// </summary>
    public class DiskEncryptionInfoReader
    {
		private const string BitlockerProductName = "BitLocker Drive Encryption";
		private const string Win32EncryptableVolumeClass = "Win32_EncryptableVolume";
		private const string EncryptionTypeHardware = "physical";
		private const string EncryptionTypeSoftware = "logical";

        private const string WMIEncryptableVolumeDeviceIDPropertyName = "DeviceId";
		private const string WMIEncryptableVolumeDriveLetterPropertyName = "DriveLetter";
        private const string WMIEncryptableVolumePersistentVolumeIDPropertyName = "PersistentVolumeID";
        private const string WMIEncryptableVolumeProtectionStatusPropertyName = "ProtectionStatus";
        private const string WMIEncryptableVolumeEncryptionMethodPropertyName = "EncryptionMethod";

        /// <summary>
        /// Reads up the product info.
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <param name="securityCenterWMISearch">The WMI search.</param>
        /// <returns>The disk encryption product, or null if no data was found</returns>
        public Product ReadInfo(Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            Product result = null;
            string infoStart = string.Format("{0}Checking Disk Encryption Status by WMI", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult, infoStart);
            var diskEncryption = this.GetDiskEncryptionInfo(securityCenterResult, securityCenterWMISearch);
            infoStart = string.Format("{0} Disk Encryption status found by WMI", Environment.NewLine);
            LogFunctions.AddLogEntry(securityCenterResult,	infoStart);

			// diskEncryption is null only when QueryWMI returned null, which happens when the
			// query threw (already logged there) or returned no collection.
			if (diskEncryption != null)
            {	
				result = new Product() ;
                result.Names = new List<string>();
                result.VendorNames = new List<string>();
                result.Names.Add(BitlockerProductName);
                result.VendorNames.Add("Microsoft Corporation");
                result.DiskEncryptionProductType = diskEncryption;
			}

            return result;
        }

        /// <summary>
        /// GetDiskEncryptionInfo
        /// </summary>
        /// <param name="securityCenterResult"></param>
        /// <param name="securityCenterWMISearch"></param>
        /// <returns></returns>
        private HdEncryption GetDiskEncryptionInfo(Data securityCenterResult, IWMISecurityCenterSearch securityCenterWMISearch)
        {
            // On OS major version 5 or lower this is an empty string, so QueryWMI builds the scope
            // with nothing after root.
            var wmiObject = securityCenterWMISearch.GetWmiSecurityNamespace();
            // Checked before the query, so a null result object is rejected with
            // ArgumentNullException instead of being passed on to QueryWMI.
            if (securityCenterResult == null)
            {
                throw new ArgumentNullException("securityCenterResult should not be null");
            }

            var queryResultProps = securityCenterWMISearch.QueryWMI(wmiObject, Win32EncryptableVolumeClass, securityCenterResult);
            if (queryResultProps != null)
            {
                return this.MapPropertiesToDiskEncryptionData(securityCenterResult, queryResultProps);
            }

            return null;
        }

        /// <summary>
        /// Maps the queried encryptable volume properties to the disk encryption data
        /// </summary>
        /// <param name="securityCenterResult">The security center result.</param>
        /// <param name="productPropertyCollections">The properties of each encryptable volume</param>
        /// <returns>The disk encryption data</returns>
        private HdEncryption MapPropertiesToDiskEncryptionData(Data securityCenterResult, IList<NameValueCollection> productPropertyCollections)
        {
            // All three lists are created before the null check, so every returned HdEncryption
            // has non-null, possibly empty, collections.
            var result = new HdEncryption();
            result.EncrypedLocations = new EncryptedLocationList();
            result.EncrypedLocations.Locations = new List<EncryptedLocation>();
            result.DiskEncryptionProductTypes = new DiskEncryptionProductType();
            result.DiskEncryptionProductTypes.Type = new List<string>();
            result.SupportedEncryptionAlgorithmsList = new SupportedEncryptionAlgoritmsList();
            result.SupportedEncryptionAlgorithmsList.Algorithms = new List<Encryption>();
            if (productPropertyCollections == null)
            {
                return result;
            }

			// Both encryption types and every BitLocker method except NONE and UNKNOWN are
			// recorded once for the whole result, even when no volume is listed.
			result.DiskEncryptionProductTypes.Type.Add(EncryptionTypeHardware);
			result.DiskEncryptionProductTypes.Type.Add(EncryptionTypeSoftware);
            DiskEncryptionMethods.GetBitLockerSupportedEncryptionMethods(result);
            foreach (var properties in productPropertyCollections)
            {
                var encryptedLocation = new EncryptedLocation();
                
				var method = properties.Get(WMIEncryptableVolumeEncryptionMethodPropertyName);
                // QueryWMI leaves out properties whose value is null, so a volume without
                // ProtectionStatus gives null here and uint.Parse throws, which this class does
                // not catch.
                var protection = uint.Parse(properties.Get(WMIEncryptableVolumeProtectionStatusPropertyName));

                // Remaps in place: 0 stays 0, 1 becomes 2 and 2 becomes uint.MaxValue, so WMI
                // status 1 is stored as "2" and status 2 as "4294967295".
                DiskEncryptionMethods.ParseProtectionStatus(ref protection);
                encryptedLocation.EncryptionAlgorithm = new EncryptionAlgorithm();
				encryptedLocation.DeviceID = properties.Get(WMIEncryptableVolumeDeviceIDPropertyName);
                encryptedLocation.DriveLetter = properties.Get(WMIEncryptableVolumeDriveLetterPropertyName);
                encryptedLocation.PersistentVolumeID = properties.Get(WMIEncryptableVolumePersistentVolumeIDPropertyName);
                encryptedLocation.ProtectionStatus = protection.ToString();
                uint methodUint;

                // A missing or non-numeric EncryptionMethod leaves the location with an
                // EncryptionAlgorithm that has neither name nor key length.
                if (uint.TryParse(method, out methodUint))
                {
                    // A number with no matching enum member still casts; ToString then gives the
                    // number itself, and GetKeyLength returns -1.
                    var bitlockerEncryptionType = (WMIBitLockerEncryptionMethods)((int)methodUint);
                    var methodKeyLength = this.GetKeyLength(bitlockerEncryptionType);
                    encryptedLocation.EncryptionAlgorithm.Name = bitlockerEncryptionType.ToString();
                    // -1 marks a method with no listed length, so KeyLength stays unset.
                    if (-1 != methodKeyLength)
                    {
                        encryptedLocation.EncryptionAlgorithm.KeyLength = methodKeyLength.ToString();
                    }
                }

                result.EncrypedLocations.Locations.Add(encryptedLocation);
            }

            return result;
        }

        /// <summary>
        /// Gets the length of the key given a specified encryption method
        /// </summary>
        /// <param name="method">the encryption method to check for</param>
        /// <returns>the length of encryption key used by method or -1 in the case of a unlisted/unknown encryption method</returns>
        private int GetKeyLength(WMIBitLockerEncryptionMethods method)
        {
            // Only the six AES cases below set a length; NONE, UNKNOWN and any other value return
            // -1.
            int keyLength = -1;
            switch (method)
            {
                case WMIBitLockerEncryptionMethods.AES_128:
                    keyLength = 128;
                    break;
                case WMIBitLockerEncryptionMethods.AES_128_WITH_DIFFUSER:
                    keyLength = 128;
                    break;
                case WMIBitLockerEncryptionMethods.AES_256:
                    keyLength = 256;
                    break;
                case WMIBitLockerEncryptionMethods.AES_256_WITH_DIFFUSER:
                    keyLength = 256;
                    break;
                // The XTS cases map to double the size in their names: XTS_AES_128 gives 256 and
                // XTS_AES_256 gives 512.
                case WMIBitLockerEncryptionMethods.XTS_AES_128:
                    keyLength = 256;
                    break;
                case WMIBitLockerEncryptionMethods.XTS_AES_256:
                    keyLength = 512;
                    break;
            }

            return keyLength;
        }
    }
}
