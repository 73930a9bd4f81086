/*
 * Loads a device's inventory from an XML file in the base folder named after its computer name. An
 * unknown device, a missing file, unreadable XML or no entry for that computer all return an empty
 * Inventory rather than null. Read and parse failures are also logged as warnings.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using InventoryDllTest;
using log4net;

namespace Server.Services.Stats
{
    public class InventoryStore : IInventoryStore
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly string _basePath;
        private readonly IClients _provider;

        public InventoryStore(string basePath, IClients provider)
        {
            _basePath = basePath;
            _provider = provider;
        }

        public Inventory Read(int deviceId)
        {
            // An unknown id gives an empty name, so the lookup falls to a file named just ".xml".
            string computerName = _provider.GetClientById(deviceId)?.ComputerName ?? "";
            string fileName = Path.Combine(_basePath, computerName + ".xml");
            if (!new FileInfo(fileName).Exists)
            {
                return new Inventory();
            }

            return DeserializeFile(computerName, fileName);
        }

        private static Inventory DeserializeFile(string computerName, string xmlFileName)
        {
            // possibility of exception several places in this routine chosing to simplify the code
            // by letting it go to one catch.
            try
            {
                // The file may hold several inventories. The one whose PCName equals the computer
                // name exactly is used.
                return InventoryManager.DecodeInventoriesFromXml(File.ReadAllText(xmlFileName))
                    .FirstOrDefault(inv => inv.PCName == computerName) ?? new Inventory();
            }
            catch (Exception e)
            {
                Log.WarnFormat("Failed to deserialize inventory file: {0}\n{1}", xmlFileName, e);
                return new Inventory();
            }
        }
    }
}
