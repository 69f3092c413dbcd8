/*
 * Internal choice of log target: text file is 0, event log is 1.
 */
namespace Pelvera.Enterprise.Services.Logging
{
    internal enum LOGTYPE
    {
        TextFile = 0,
        EventLog = 1
    }
}
