/*
 * Finds the group that a given policy belongs to.
 */
using ApplicationDataDLL;

namespace Server
{
    public interface IPolicyToGroupFinder
    {
        clsGroup FindGroup(clsPolicy policy);
    }
}
