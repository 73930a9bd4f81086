/*
 * Supplies the current time in both UTC and local form.
 */
using System;

namespace GarneRo.Core
{
    public interface ITimeProvider
    {
        DateTime UtcNow { get; }
        DateTime Now { get; }
    }
}
