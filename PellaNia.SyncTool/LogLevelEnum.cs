/*
 * Ranks log severity from Debug as 0 up to Error as 3.
 */
namespace PellaNia.SyncTool
{
    public enum LogLevelEnum { Debug = 0, Info = 1, Warning = 2, Error = 3 }
}
