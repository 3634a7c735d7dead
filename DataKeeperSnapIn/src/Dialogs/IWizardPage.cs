namespace DorneVik.Dialogs
{
    /// <summary>
    /// An interface implemented to allow host ("shell") to notify this wizard page that it is about to become visible.
    /// Useful for data collection pages that need to lazily poll on target system.
    /// </summary>
    interface IWizardPage
    {
        /// <summary>
        /// Called just before the page is shown, so data can be fetched lazily from the target
        /// system.
        /// </summary>
        void EnteringPage();
    }
}
