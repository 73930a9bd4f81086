/*
 * Time unit for grouping captures: day, month or year.
 */
namespace Server.Services
{
    public enum CaptureGroupingGranularity
    {
        Day,
        Month,
        Year
    }
}
