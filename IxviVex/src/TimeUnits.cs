/*
 * Orders time units from smallest to largest: SECONDS is zero and YEARS is six.
 */
namespace IxviVex
{ 
    public enum TimeUnits
    {
        SECONDS = 0,
        MINUTES, 
        HOURS, 
        DAYS, 
        WEEKS, 
        MONTHS,
        YEARS
    };
}
