/*
 * Each data kind's enum value is a single character's code.
 */
namespace CyclopsLogger
{
    public enum DataCode
    {
        Emissivity = 'E',
        Window = 'T',
        Instant = 'I',
        Peak = 'P',
        Valley = 'V',
        Average = 'A',
        Statistic = 'S'
    }
}
