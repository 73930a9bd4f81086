using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management;

namespace Server
{
    public class WmiDumper
    {
        private readonly string[] _wmiClassNames;

        public static bool DumpWmiInfo()
        {
            try
            {
                var dumper = new WmiDumper(
                    "Win32_Processor",
                    "Win32_BIOS",
                    "Win32_DiskDrive",
                    "Win32_BaseBoard",
                    "Win32_ComputerSystem",
                    "Win32_VideoController",
                    "Win32_NetworkAdapterConfiguration"
                );

                string fileName = string.Format("wmidump{0:yyyyMMddHHmmssfff}.csv", DateTime.UtcNow);

                var path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Taltetra", "GarneRo", fileName);
                using (var fileStream = File.OpenWrite(path))
                using (var sw = new StreamWriter(fileStream))
                {
                    dumper.Dump(sw);
                }
            }
            catch
            {
                return false;
            }
            return true;
        }

        public WmiDumper(params string[] wmiClassNames)
        {
            _wmiClassNames = wmiClassNames;
        }

        public void Dump(TextWriter writer)
        {
            writer.WriteLine("WmiClassName,WmiPropertyName,WmiPropertyValue");

            foreach (var item in _wmiClassNames.SelectMany(GetWmiClassData))
                writer.WriteLine("{0},{1},{2}", item.Item1, item.Item2, item.Item3);
        }

        private static IEnumerable<Tuple<string, string, string>> GetWmiClassData(string className)
        {
            var managementClass = new ManagementClass(className);
            foreach (var mo in managementClass.GetInstances())
            {
                foreach (var property in mo.Properties)
                {
                    var value = GetValue(property);

                    yield return Tuple.Create(className, property.Name, value);
                }
            }
        }

        private static string GetValue(PropertyData property)
        {
            if (property.Value == null)
                return "";

            if (property.Value is string)
                return property.Value.ToString();

            var enumerable = property.Value as System.Collections.IEnumerable;
            if (enumerable != null)
                return "[" + string.Join(";", enumerable.Cast<object>().ToArray()) + "]";

            return property.Value.ToString();
        }
    }
}
