using System;
using System.Collections.Generic;
using log4net.Core;
using log4net.Filter;


namespace DorneVik.Logging.Filter
{
    /// <summary>
    /// A filter for dropping log messages which duplicate another message recorded recently.
    /// <para/>
    /// The rendered message text must completely duplicate a recently logged message.  To avoid a situation where logging is
    /// suppressed entirely due to a large number of different messages, a duplicate filter allows a certain number
    /// (MaximumMessagesBeforeSuppression) of repetitions of the same message before suppression begins to occur.  Once suppression
    /// begins, a duplicate message is still logged whenever more than MaximumSecondsBetweenDuplicateMessages have elapsed since
    /// suppression began or since the last message logged during suppression.  Suppression ends once no duplicate of the message
    /// has been seen for more than MinimumIdleSecondsToRemoveSuppression.
    /// </summary>
    public class DuplicateFilter : FilterSkeleton
    {
        /// <summary>
        /// Counted per message text. With the default of 1 the first occurrence is logged and
        /// suppression starts at the second occurrence seen within the idle window.
        /// </summary>
        private uint maximumMessagesBeforeSuppression = 1;
        private uint minimumIdleSecondsToRemoveSuppression = 60;
        private uint maximumSecondsBetweenDuplicateMessages = 900;       //  15 minutes
        /// <summary>
        /// Keyed by the rendered message text. Entries are never removed, so every distinct message
        /// stays in memory for the life of the filter. Access is not synchronized.
        /// </summary>
        private Dictionary<String, PerMessageInfo> suppressedMessages = new Dictionary<String, PerMessageInfo>();
    

        #region FilterSkeleton

        public override FilterDecision Decide(LoggingEvent logEvent)
        {

            FilterDecision Decision = FilterDecision.Neutral;
            DateTime Now = DateTime.Now;
            // Two events with the same rendered text share one entry whatever their level or
            // logger.
            String EventKey = logEvent.RenderedMessage;
            PerMessageInfo MessageInfo = null;

            if (suppressedMessages.ContainsKey(EventKey))
            {
                MessageInfo = suppressedMessages[EventKey];
            }
            else
            {
                // A new entry starts at count 0 with LastLogAttempt set to now, so the idle test
                // below cannot reset it on first sight.
                MessageInfo = new PerMessageInfo();
                MessageInfo.MessageCount = 0;
                MessageInfo.LastLogAttempt = Now;
                suppressedMessages[EventKey] = MessageInfo;
            }

            MessageInfo.MessageCount++;
            // The idle gap is measured from the previous attempt, whether that attempt was logged
            // or suppressed. A message repeated every 30 seconds never goes idle under the 60
            // second default and stays suppressed.
            if ((Now - MessageInfo.LastLogAttempt).TotalSeconds > minimumIdleSecondsToRemoveSuppression)
            {
                // After a reset the count is 0 rather than 1, so the next repeat counts as the
                // first again. With the default limit, two more repeats are therefore logged
                // before suppression resumes.
                MessageInfo.MessageCount = 0;
            }
            else if (MessageInfo.MessageCount > maximumMessagesBeforeSuppression)
            {
                // On the first suppressed occurrence the window starts now, so the check below
                // denies it. Suppression always begins with a denial.
                if (MessageInfo.MessageCount == maximumMessagesBeforeSuppression + 1)
                {
                    MessageInfo.LastLogDuringSuppression = Now;
                }

                // Lets one copy through once per window. With the 900 second default, a message
                // repeated every second is logged again about every 15 minutes.
                if ((Now - MessageInfo.LastLogDuringSuppression).TotalSeconds > maximumSecondsBetweenDuplicateMessages)
                {
                    MessageInfo.LastLogDuringSuppression = Now;
                }
                else
                {
                    Decision = FilterDecision.Deny;
                }
            }

            // Updated on every path, including denied ones, so continued repeats keep the entry
            // from going idle.
            MessageInfo.LastLogAttempt = Now;
            return Decision;
        }

        #endregion FilterSkeleton

        #region Properties

        /// <summary>
        /// Maximum allowed repetitions of a message before suppression begins to occur.  Suppression is removed once no duplicate of
        /// the message has been seen for MinimumIdleSecondsToRemoveSuppression.
        /// <para/>
        /// The default value is 1. 
        /// </summary>
        public uint MaximumMessagesBeforeSuppression
        {
            get
            {
                return maximumMessagesBeforeSuppression;
            }
            set
            {
                maximumMessagesBeforeSuppression = value;
            }
        }

        /// <summary>
        /// Minimum seconds required between occurrances of a message to reset message suppression.
        /// <para/>
        /// The default value is 60 (seconds).
        /// </summary>
        public uint MinimumIdleSecondsToRemoveSuppression
        {
            get
            {
                return minimumIdleSecondsToRemoveSuppression;
            }
            set
            {
                minimumIdleSecondsToRemoveSuppression = value;
            }
        }

        /// <summary>
        /// Maximum permitted seconds before allowing a duplicate log message to be logged, while still suppressing duplicate messages.
        /// <para/>
        /// The default value is 900 (seconds).
        /// </summary>
        public uint MaximumSecondsBetweenDuplicateMessages
        {
            get
            {
                return maximumSecondsBetweenDuplicateMessages;
            }
            set
            {
                maximumSecondsBetweenDuplicateMessages = value;
            }
        }

        #endregion Properties
    }

    class PerMessageInfo
    {
        private int messageCount = 0;
        private DateTime lastLogAttempt = new DateTime();
        private DateTime lastLogDuringSuppression = new DateTime();

        /// <summary>
        /// The number of occurrances of this type of message since suppression was last reset.
        /// </summary>
        public int MessageCount
        {
            get
            {
                return messageCount;
            }
            set
            {
                messageCount = value;
            }
        }

        /// <summary>
        /// The most recent attempt to log this type of message (logged or suppressed).
        /// </summary>
        public DateTime LastLogAttempt
        {
            get
            {
                return lastLogAttempt;
            }
            set
            {
                lastLogAttempt = value;
            }
        }

        /// <summary>
        /// The time suppression began, or the most recent time the message was logged during ongoing message suppression.
        /// </summary>
        public DateTime LastLogDuringSuppression
        {
            get
            {
                return lastLogDuringSuppression;
            }
            set
            {
                lastLogDuringSuppression = value;
            }
        }

    }
}
