/*
 * Identifies the storage provider kind with fixed values: two cloud services and a local network
 * destination.
 */
namespace ElbeVex.Core
{
    public enum ProviderType
    {
        GoogleDrive = 0,
        OneDrive = 1,
        LocalNetwork = 2
    }
}
