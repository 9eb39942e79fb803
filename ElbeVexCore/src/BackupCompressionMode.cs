/*
 * Enumerates backup compression modes, with None as the zero value and Zip as 1.
 */
namespace ElbeVex.Core
{
    public enum BackupCompressionMode
    {
        None = 0,
        Zip = 1
    }
}
