/*
 * Three hotspot drawing modes, numbered 0 to 2 in declaration order.
 */
using utils;

namespace examdata.client.examProperties.answers
{
    public enum HotspotDrawMode
    {
        None, OutLine, Filled
    }
}
