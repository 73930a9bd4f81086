using System.IO;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using log4net;

namespace Server.Reporting
{
    public class ClientCertificateInfoImporter : IDataImporter
    {
        private readonly string _filename;
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public ClientCertificateInfoImporter(string filename)
        {
            _filename = filename;
            if (!File.Exists(_filename))
            {
                TouchFile();
            }
        }

        public event System.Action<string, string> NewClientCertificateInfo;

        public void ImportData()
        {
            var info = ReadFromFile();
            if (info != null)
                RaiseCallback(info);
        }

        private void RaiseCallback(ClientCertificateInfo info)
        {
            System.Action<string, string> raiseEvent = NewClientCertificateInfo;
            if (raiseEvent != null)
                raiseEvent(info.CertificateName, info.Password);
        }

        public ClientCertificateInfo ReadFromFile()
        {
            try
            {
                return ReadFile(_filename);
            }
            catch (System.Exception ex)
            {
                Log.Error("ReadFromFile: ", ex);
                return null;
            }
        }

        private ClientCertificateInfo ReadFile(string fileName)
        {
            var data = ReadTextFromFile(fileName);

            if (data.Length >= 2)
            {
                return ConvertToClientCertificateInfo(data);
            }

            Log.Debug("ReadFile: Not enough data. Return null");
            return null;
        }

        private string[] ReadTextFromFile(string fileName)
        {
            var data = File.ReadAllLines(fileName)
                           .Select(s => s.Trim())
                           .Where(s => s != "")
                           .ToArray();
            TouchFile();
            return data;
        }

        private ClientCertificateInfo ConvertToClientCertificateInfo(string[] data)
        {
            var values = data[1].Split(',');
            if (values.Length >= 2)
            {
                return new ClientCertificateInfo(values[0].Trim(), values[1].Trim());
            }

            Log.Warn("ConvertToClientCertificateInfo: Cannot convert. Return null");
            return null;
        }

        private void TouchFile()
        {
            try
            {
                File.WriteAllText(_filename, "Write data broker client certificate information as: certificate_filename, password");
            }
            catch (System.Exception ex)
            {
                Log.Error("TouchFile: ", ex);
            }
        }
    }
}
