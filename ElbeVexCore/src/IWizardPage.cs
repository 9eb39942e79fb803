/*
 * Two-method contract for wizard pages, a validity check and a sync step, with no implementation
 * here.
 */
namespace ElbeVex.Core
{
    public interface IWizardPage
    {
        bool IsValid();
        void SyncToJob();
    }
}
