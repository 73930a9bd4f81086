/*
 * Memory figures for the machine overall and for a process.
 */
using System;

namespace Taltetra.Testing.Models
{
    public class RAMUsageData
    {
        public Double TotalRAM { get; set; }
        public Double TotalRAMUsed { get; set; }
        public Double TotalRAMUsedByProcess { get; set; }     
    }
}
