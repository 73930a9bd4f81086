using System;
using System.IO;
using System.Xml.Serialization;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    /// <summary>
    /// The licence the server holds (Data/Licence.xml): who it is for, its activation code, how many
    /// workstations it covers and until when. Without a licence file every product is unlicensed.
    /// </summary>
    public class clsLicence2
    {
        public const string LicenceFileName = "Licence.xml";

        /// <summary>The licence as Licence.xml stores it.</summary>
        [Serializable]
        [XmlRoot("Licence")]
        public class LicenceData
        {
            public string EstablishmentName { get; set; } = "";
            public string ActivationCode { get; set; } = "";
            public int MaxWorkstations { get; set; }
            public DateTime ExpirationDate { get; set; } = DateTime.MinValue;
            public DateTime MsmExpirationDate { get; set; } = DateTime.MinValue;
            public DateTime SupportDueDate { get; set; } = DateTime.MinValue;
        }

        private readonly LicenceData _data;
        private readonly bool _licenceRead;

        /// <summary>Reads the licence file; a missing or unreadable file leaves the server unlicensed.</summary>
        public clsLicence2(string fileName)
        {
            try
            {
                if (fileName != null && File.Exists(fileName))
                {
                    _data = clsXMLSerialise.DeSerialise<LicenceData>(File.ReadAllText(fileName));
                    _licenceRead = _data != null;
                }
            }
            catch (InvalidOperationException)
            {
                _licenceRead = false;
            }

            _data = _licenceRead ? _data : new LicenceData();
        }

        public string EstablishmentName => _data.EstablishmentName;

        public string ActivationCode => _data.ActivationCode;

        /// <summary>Workstations the licence covers; none without a valid licence.</summary>
        public int MaxWorkstations => ValidLicence ? _data.MaxWorkstations : 0;

        public DateTime ExpirationDate => _data.ExpirationDate;

        public DateTime MsmExpirationDate => _data.MsmExpirationDate;

        public DateTime SupportDueDate => _data.SupportDueDate;

        /// <summary>A licence was read, carries an activation code and has not expired.</summary>
        public bool ValidLicence =>
            _licenceRead && !string.IsNullOrEmpty(_data.ActivationCode) && _data.ExpirationDate.Date >= DateTime.Now.Date;

        /// <summary>Multi server management needs a valid licence whose MSM date has not passed.</summary>
        public bool IsLicencedForMsm()
        {
            return ValidLicence && _data.MsmExpirationDate.Date >= DateTime.Now.Date;
        }
    }
}
