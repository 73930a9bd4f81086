/*
 * Contract with one method that returns every Recording item.
 */
using Data.Models;
using System.Collections.Generic;
using Data.PseudoModels;

namespace Data.Core.Services
{
    public interface IRecordingService
    {
        IEnumerable<Recording> GetAllRecordings();
    }
}
