/*
 * Two layout schemes, numbered 1 and 2, selected by value.
 */
namespace examdata.client.examProperties
{
    public enum LayoutScheme
    {
        ONEBYONELAYOUT = 1,
        ALLSCROLLINGLAYOUT = 2
    };
}
