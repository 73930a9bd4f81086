using System;
using System.IO;
using System.Linq;
using InventoryDllTest;

namespace Server.Services.Stats
{
    public interface IInventoryStore
    {
        Inventory Read(int deviceId);
    }
}
