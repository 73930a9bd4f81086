using System;
using System.Collections.Generic;
using System.IO;
using GarneRo.Core.Extensions;

namespace Server.Services.Stats
{
    public interface IDeviceStatsPersister<T>
    {
        Dictionary<string, T> Load();
        void Save(Dictionary<string, T> details);
    }
}
