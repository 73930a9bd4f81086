/*
 * Supplies make, serial number and model for each requested device from its stored inventory.
 * Every requested id gets a row, with empty strings for any value the inventory lacks. Serial
 * number and make come from the first baseboard entry, and model from the first computer-system
 * entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarneRo.Core.Stats;
using Newtonsoft.Json.Linq;

namespace Server.Services.Stats
{
    public class InventoryData
    {
        public string Make { get; set; }
        public string SerialNumber { get; set; }
        public string Model { get; set; }
    }
    /// <summary>
    /// Takes a device id and and provides Inventory Details
    /// </summary>
    public class InventoryStatsProvider : IDeviceStatsProvider
    {
        private readonly IInventoryStore _store;


        public InventoryStatsProvider(IInventoryStore store)
        {
            _store = store;
        }

        public IEnumerable<string> AvailableColumns()
        {
            return new InventoryData().ToColumns();
        }

        public IEnumerable<DeviceStats> GetStats(IEnumerable<int> clientIds, DateTime? startDate = null)
        {
            // Select is deferred, so the store is read for each device only when the caller
            // enumerates, and again on every later enumeration.
            return clientIds.Select(c =>
            {
                var inventory = _store.Read(c);
                return new DeviceStats
                {
                    Id = c,
                    Data = JObject.FromObject(new InventoryData
                    {
                        SerialNumber = inventory?.BaseBoard?.FirstOrDefault()?.SerialNumber ?? "",
                        Model = inventory?.ComputerSystem?.FirstOrDefault()?.Model ?? "",
                        Make = inventory?.BaseBoard?.FirstOrDefault()?.Manufacturer ?? "",
                    })
                };
            });
        }
    }
}
