/*
 * Time units from seconds to years, numbered zero through six in ascending size.
 */
namespace IxviVex
{
    public enum TimeUnits
    {
        SECONDS = 0,
        MINUTES = 1,
        HOURS = 2,
        DAYS = 3,
        WEEKS = 4,
        MONTHS = 5,
        YEARS = 6
    }
}
