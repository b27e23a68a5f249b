/*
 * Turns keystrokes from a keyboard-style card reader into a CreditCard. ParseKeyPress receives
 * each character, and a '%' or '?' while idle calls StartReading. StartReading clears StripeData,
 * starts a one-shot 100 ms timer and raises CardReadingStarted. Every later character except a
 * carriage return is appended and restarts the timer, so a read ends only after 100 ms with no
 * input. The timer's Elapsed then runs StopReading, which builds CreditCard from StripeData and
 * raises CardReadingComplete on the thread of the ISynchronizeInvoke given to the constructor.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Timers;

namespace CreditCard
{
    public class CardReader
    {
        // Properties
        private CreditCard _CreditCard;
        private string _StripeData;

        // Events
        private CardReadingStartedEventHandler CardReadingStartedEvent;
        private CardReadingCompleteEventHandler CardReadingCompleteEvent;

        // Private fields
        private bool _readingCard;

        /// <summary>
        /// Replaced by each StartReading and disposed by StopReading; it is assigned through
        /// tmrCardDone so the Elapsed handler moves with it.
        /// </summary>
        private Timer _tmrCardDone;

        /// <summary>
        /// Milliseconds of silence after the last character that end a read.
        /// </summary>
        private const int EndCardThreshold = 100;
        /// <summary>
        /// Becomes each timer's SynchronizingObject; if it is null, Elapsed runs on a thread-pool
        /// thread.
        /// </summary>
        private readonly ISynchronizeInvoke _syncObject;

        public CreditCard CreditCard
        {
            get => _CreditCard;
            set => _CreditCard = value;
        }

        public string StripeData
        {
            get => _StripeData;
            set => _StripeData = value;
        }

        // Events
        public event CardReadingStartedEventHandler CardReadingStarted
        {
            add
            {
                // Lock-free subscribe: the observed delegate is combined with the new one, and
                // CompareExchange stores the result only if the field still holds the observed
                // delegate; if another thread changed it meanwhile, the loop retries with the new
                // value, so no subscription is lost.
                CardReadingStartedEventHandler cardReadingStartedEvent = CardReadingStartedEvent;
                CardReadingStartedEventHandler cardReadingStartedEventHandler;
                do
                {
                    cardReadingStartedEventHandler = cardReadingStartedEvent;
                    var value2 = (CardReadingStartedEventHandler)Delegate.Combine(cardReadingStartedEventHandler, value);
                    cardReadingStartedEvent = System.Threading.Interlocked.CompareExchange(ref CardReadingStartedEvent, value2, cardReadingStartedEventHandler);
                }
                while (cardReadingStartedEvent != cardReadingStartedEventHandler);
            }
            remove
            {
                // Same retry loop as add, using Delegate.Remove; removing a handler that isn't
                // subscribed leaves the list unchanged.
                CardReadingStartedEventHandler cardReadingStartedEvent = CardReadingStartedEvent;
                CardReadingStartedEventHandler cardReadingStartedEventHandler;
                do
                {
                    cardReadingStartedEventHandler = cardReadingStartedEvent;
                    var value2 = (CardReadingStartedEventHandler)Delegate.Remove(cardReadingStartedEventHandler, value);
                    cardReadingStartedEvent = System.Threading.Interlocked.CompareExchange(ref CardReadingStartedEvent, value2, cardReadingStartedEventHandler);
                }
                while (cardReadingStartedEvent != cardReadingStartedEventHandler);
            }
        }

        public event CardReadingCompleteEventHandler CardReadingComplete
        {
            add
            {
                CardReadingCompleteEventHandler cardReadingCompleteEvent = CardReadingCompleteEvent;
                CardReadingCompleteEventHandler cardReadingCompleteEventHandler;
                do
                {
                    cardReadingCompleteEventHandler = cardReadingCompleteEvent;
                    var value2 = (CardReadingCompleteEventHandler)Delegate.Combine(cardReadingCompleteEventHandler, value);
                    cardReadingCompleteEvent = System.Threading.Interlocked.CompareExchange(ref CardReadingCompleteEvent, value2, cardReadingCompleteEventHandler);
                }
                while (cardReadingCompleteEvent != cardReadingCompleteEventHandler);
            }
            remove
            {
                CardReadingCompleteEventHandler cardReadingCompleteEvent = CardReadingCompleteEvent;
                CardReadingCompleteEventHandler cardReadingCompleteEventHandler;
                do
                {
                    cardReadingCompleteEventHandler = cardReadingCompleteEvent;
                    var value2 = (CardReadingCompleteEventHandler)Delegate.Remove(cardReadingCompleteEventHandler, value);
                    cardReadingCompleteEvent = System.Threading.Interlocked.CompareExchange(ref CardReadingCompleteEvent, value2, cardReadingCompleteEventHandler);
                }
                while (cardReadingCompleteEvent != cardReadingCompleteEventHandler);
            }
        }

        private Timer tmrCardDone
        {
            get => _tmrCardDone;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Unhooks the handler from the outgoing timer before hooking up the new one, so
                // only the current timer can call tmrCardDone_Tick; the removal matches because
                // delegates for the same method on the same instance compare equal.
                var tmrCardDone_TickDelegate = new ElapsedEventHandler(tmrCardDone_Tick);
                if (_tmrCardDone != null)
                {
                    _tmrCardDone.Elapsed -= tmrCardDone_TickDelegate;
                }

                _tmrCardDone = value;
                if (_tmrCardDone != null)
                {
                    _tmrCardDone.Elapsed += tmrCardDone_TickDelegate;
                }
            }
        }

        public CardReader(ISynchronizeInvoke syncObject)
        {
            _readingCard = false;
            _syncObject = syncObject;
        }

        /// <summary>
        /// Returns true when the reader consumed the key and false when it is ordinary input; the
        /// timer is touched only while _readingCard is true, which StartReading sets just before
        /// creating it.
        /// </summary>
        public bool ParseKeyPress(char c)
        {
            bool result;
            if (_readingCard)
            {
                // A carriage return is swallowed without being stored and without restarting the
                // timer.
                if (c == '\r')
                {
                    result = true;
                }
                else
                {
                    StripeData += c;
                    // Stop then Start resets the countdown, so the 100 ms is measured from this
                    // character.
                    tmrCardDone.Stop();
                    tmrCardDone.Start();
                    result = true;
                }
            }
            else if (c == '%' || c == '?')
            {
                // The starting '%' or '?' is not kept, because StartReading resets StripeData to
                // empty.
                StartReading();
                result = true;
            }
            else
            {
                result = false;
            }

            return result;
        }

        private void StartReading()
        {
            _readingCard = true;
            StripeData = "";

            tmrCardDone = new Timer(EndCardThreshold);
            tmrCardDone.SynchronizingObject = _syncObject;
            // With AutoReset false, Elapsed fires once and ends this read.
            tmrCardDone.AutoReset = false;
            tmrCardDone.Start();

            // Copied to a local before the null check, so a concurrent unsubscribe cannot null it
            // between the check and the call.
            CardReadingStartedEventHandler cardReadingStartedEvent = CardReadingStartedEvent;
            if (cardReadingStartedEvent != null) cardReadingStartedEvent.Invoke();
        }

        private void tmrCardDone_Tick(object sender, EventArgs e)
        {
            StopReading();
        }

        private void StopReading()
        {
            // The disposed timer stays in the field until the next StartReading replaces it.
            tmrCardDone.Stop();
            tmrCardDone.Dispose();

            _readingCard = false;
            // Parse and validation results end up in CreditCard.Errors; completion is raised
            // whether or not the read was valid.
            CreditCard = new CreditCard(StripeData);
            
            CardReadingCompleteEventHandler cardReadingCompleteEvent = CardReadingCompleteEvent;
            if (cardReadingCompleteEvent != null) cardReadingCompleteEvent.Invoke();
        }

        // Delegates
        public delegate void CardReadingStartedEventHandler();
        public delegate void CardReadingCompleteEventHandler();
    }
}
