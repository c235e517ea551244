
/*
 * Defines three trace levels, INFO, ERROR and DEBUG, with underlying values zero to two.
 */
namespace rbRunPSScript
{
    public enum TraceType { INFO, ERROR, DEBUG }
}
