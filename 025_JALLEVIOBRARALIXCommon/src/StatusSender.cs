/*
 * Lets code report status text and progress without knowing who displays it. Listeners assign
 * handlers to the public static delegate fields, and each Clear or Update method calls its handler
 * only when one is set, otherwise doing nothing. The secondary status methods fall back to the
 * primary status handlers when no secondary handler is set.
 */
namespace JALLEVIO.BRARALIX.Common
{
    /// <summary>
    /// Sends status and progress updates to registered listeners.
    /// </summary>
    public static class StatusSender
    {
        //
        // Events Delegates
        //
        public delegate void StatusClearEvent();
        public delegate void ProgressClearEvent();

        public delegate void StatusUpdateEvent(string status);
        public delegate void ProgressUpdateEvent(int maxProgress, int progress);

        //
        // Handler declarations
        //
        public static StatusClearEvent StatusClear;
        public static StatusClearEvent StatusSecondaryClear;
        public static ProgressClearEvent ProgressClear;

        /// <summary>
        /// These are plain delegate fields: assigning with = replaces any handler already set,
        /// while += chains several handlers.
        /// </summary>
        public static StatusUpdateEvent StatusUpdate;
        public static StatusUpdateEvent StatusSecondaryUpdate;
        public static ProgressUpdateEvent ProgressUpdate;

        public static void ClearStatus()
        {
            if (StatusClear != null)
                StatusClear();
        }

        public static void ClearProgress()
        {
            if (ProgressClear != null)
                ProgressClear();
        }

        public static void UpdateStatus(string status)
        {
            if (StatusUpdate != null)
                StatusUpdate(status);
        }

        /// <summary>
        /// Both arguments are passed through unchanged; nothing here checks progress against
        /// maxProgress.
        /// </summary>
        public static void UpdateProgress(int maxProgress, int progress)
        {
            if (ProgressUpdate != null)
                ProgressUpdate(maxProgress, progress);
        }

        public static void UpdateSecondaryStatus(string status)
        {
            if (StatusSecondaryUpdate != null)
                StatusSecondaryUpdate(status);
            else
                UpdateStatus(status);
        }

        public static void ClearSecondaryStatus()
        {
            if (StatusSecondaryClear != null)
                StatusSecondaryClear();
            else
                ClearStatus();
        }
    }
}
