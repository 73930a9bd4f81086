/*
 * Bundles a policy cache and a groups cache, both built over the same application data and the
 * same server message function.
 */
using System;
using ApplicationDataDLL;

namespace ServerApp;

public class AppDataCache
{
    public PolicyCache PolicyCache { get; }
    public GroupsCache GroupsCache { get; }

    public AppDataCache(clsApplicationData applicationData, Func<string, string?> sendMessage)
    {
        PolicyCache = new PolicyCache(sendMessage, applicationData);
        GroupsCache = new GroupsCache(sendMessage, applicationData);
    }
}
