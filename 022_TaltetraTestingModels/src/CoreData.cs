/*
 * One core's CPU reading: its zero-based core index and its usage value.
 */
using System;

namespace Taltetra.Testing.Models
{
    public class CoreData
    {
        public int CoreNumber { get; set; }
        public Double Usage { get; set; }
    }
}
