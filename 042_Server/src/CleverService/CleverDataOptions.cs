/*
 * Options for username extraction: which source to prefer, and a function supplying custom
 * username mappings that returns an empty map by default.
 */
using System;
using System.Collections.Generic;
using ServerApp.Clever.Controllers;

namespace Server.CleverService
{
    public class CleverDataOptions
    {
        public CleverUsernamePreference UsernameMappingPreference{ get; set; }

        public Func<IReadOnlyDictionary<string, string>> CustomUserMapping { get; set; } = () => new Dictionary<string, string>();
    }
}
