/*
 * Each packet kind's value is its ASCII character code, so ClassicData equals 67.
 */
namespace CyclopsLogger
{
    public enum PacketCode
    {
        ClassicData = 'C',
        ClassicHold = 'H',
        AdvancedData = '1',
        AdvancedPacket = '2',
        AdvancedBurst = '3',
        RouteData = '4',
        Heartbeat = '0'
    }
}
