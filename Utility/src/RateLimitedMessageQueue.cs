using System.Collections.Generic;

namespace Utility
{
    /// <summary>
    /// Queues messages that should not be sent en-mass
    /// </summary>
    public class RateLimitedMessageQueue
    {
        public Dictionary<string, List<string>> _messageQueue;
        public Dictionary<string, string> _messages;

        public RateLimitedMessageQueue()
        {
            _messageQueue = new Dictionary<string, List<string>>();
            _messages = new Dictionary<string, string>();
        }

        /// <summary>
        /// Queue a message with the given queue name so that any waiting executors
        /// will receive it
        /// </summary>
        /// <param name="queueName"></param>
        /// <param name="msg"></param>
        public void QueueMessage(string queueName, string msg)
        {
            // Locking _messageQueue keeps concurrent callers from racing on the dictionary and its
            // lists. Code that reads the public fields directly must take the same lock.
            lock (_messageQueue)
            {
                List<string> val = null;

                if (_messageQueue.TryGetValue(queueName, out val))
                {
                    val.Add(msg);
                }
                else
                {
                    // The first message for a name creates its list; later messages append in call
                    // order.
                    val = new List<string>();
                    _messageQueue[queueName] = val;
                    val.Add(msg);
                }
            }
        }

        /// <summary>
        /// Add a named queue which processes only one message
        /// (recentMessageSupercedesAllPrior). The processor will
        /// always get the newest message, and never have to
        /// deal with a queue of messages that are only counted once.
        /// </summary>
        /// <param name="queueName"></param>
        /// <param name="recentMessageSupercedesAllPrior"></param>
        public void AddNewQueue(string queueName, bool recentMessageSupercedesAllPrior)
        {

        }
    }
}
