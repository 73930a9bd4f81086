/*
 * Contract for reading every Capture item, or only those newer than a given time.
 */
using Data.PseudoModels;
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface ICaptureService
    {
        IEnumerable<Capture> GetAllCaptures();
        IEnumerable<Capture> GetCapturesNewerThan(DateTime dateTime);
    }
}
