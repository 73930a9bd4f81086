using System;

namespace Server.ManagedPolicies
{
    public class ManagedPolicyGuidVersionPair
    {
        public Guid Guid { get; set; }
        public int Version { get; set; }
    }
}
