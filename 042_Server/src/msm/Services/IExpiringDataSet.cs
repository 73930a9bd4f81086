using System;
using System.Collections.Generic;
using System.Linq;
using GarneRo.Core;

namespace msm.Services
{
    public interface IExpiringDataSet<TK>
    {
        void StoreEntry(TK entry);
        bool CheckEntryAlreadyPresent(TK entry);
    }
}
