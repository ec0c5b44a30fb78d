/*
 * Runs a diagnosis exchange with a terminal over a TCPConnection. It sends 06 70 00, waits for the
 * 80 00 00 acknowledgement, then reads 3-byte headers and their payloads until a completion or
 * failure header arrives, collecting text lines and any error message in a Rueckgabe. Two
 * System.Timers timers bound each wait; their handlers count down MAXSTATUSINFO and raise ABORT,
 * which the polling loops check between Receive calls. DoDiagnosis stores TIMEOUT before calling
 * SetTimer, which needs it for both intervals.
 */
using System;
using System.Linq;
using System.Net.Sockets;
using System.Timers;

namespace ZVT
{
    class Diagnosis
    {
        /// <summary>
        /// Ticks every TIMEOUT seconds during the wait for the first acknowledgement; each tick
        /// either sends the intermediate status or, once MAXSTATUSINFO reaches zero, raises ABORT.
        /// </summary>
        private Timer TimeoutTimer = new Timer();
        private Timer TimeoutBeleg = new Timer();
        private TCPConnection TCP;
        private Converter CONVERT;
        private byte[] SENDINTERMEDIATE = new byte[3] { 0x84, 0x9c, 0x00 };
        private byte[] OK = new byte[3] { 0x80, 0x00, 0x00 };
        private byte[] COMPLETIONBYTE = new byte[2] { 0x06, 0x0f };
        private byte[] DIAGNOSISFAILED = new byte[2] { 0x06, 0x1e };
        private byte[] ABORTBYTE = new byte[3] { 0x06, 0xb6, 0x00 };
        private byte TIMEOUT;
        /// <summary>
        /// Ticks left before an abort; the handlers decrement it, and the receipt loop refills it
        /// from pMaxStatusInformation for every record.
        /// </summary>
        private byte MAXSTATUSINFO;
        private bool COMPLETION;
        /// <summary>
        /// Set in the timer handlers, which System.Timers raises on a thread-pool thread, and
        /// polled by the receive loops.
        /// </summary>
        private bool ABORT;

        /// <summary>
        /// An instance field, so repeated calls on the same object return the same Rueckgabe, with
        /// SetRueckgabe run on it at the start of each call.
        /// </summary>
        private Rueckgabe rueck = new Rueckgabe();
        public Rueckgabe DoDiagnosis(TCPConnection pTcp, Converter pConvert, ErrorCodeList pErrorCodeListe, byte pTimeout, byte pMaxStatusInformation, string pPrintByEcr)
        {
            TCP = pTcp;
            CONVERT = pConvert;
            TIMEOUT = pTimeout;
            MAXSTATUSINFO = pMaxStatusInformation;
            ABORT = false;
            COMPLETION = false;

            rueck.SetRueckgabe();
            byte[] diagnosis = new byte[3] { 0x06, 0x70, 0x00 };

            rueck.SENDESTATUS = TCP.Send(diagnosis);

            // SetTimer removes its handlers before adding them, so a later call on the same
            // instance still runs each once per tick.
            SetTimer();
            TimeoutTimer.Start();
            byte[] data;
            // A null from Receive counts as no data yet. With TIMEOUT 5 and pMaxStatusInformation
            // 3, the timer sends the intermediate status at 5, 10 and 15 seconds and aborts at 20.
            do
            {
                data = TCP.Receive(3);
            } while (data == null && ABORT == false);

            // ABORT is tested first, so after a timeout a null data never reaches SequenceEqual.
            if (ABORT == true || data.SequenceEqual(OK) == false)
            {
                TimeoutTimer.Stop();
                TCP.Send(ABORTBYTE);
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }
            TimeoutTimer.Stop();

            while (COMPLETION != true)
            {
                // Refilled for each record, so the tick allowance covers each receipt line rather
                // than the whole receipt.
                MAXSTATUSINFO = pMaxStatusInformation;

                TimeoutBeleg.Start();
                do
                {
                    data = TCP.Receive(3);
                } while (data == null && ABORT == false);
                TimeoutBeleg.Stop();

                if (data == null || ABORT == true)
                {
                    TCP.Send(ABORTBYTE);
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }

                // Only the first two header bytes choose the branch; the third gives the length of
                // the payload that follows.
                if (data[0] == COMPLETIONBYTE[0] && data[1] == COMPLETIONBYTE[1])
                {
                    COMPLETION = true;
                    rueck.VORGANGSSTATUS = true;
                    rueck.BELEGCOMPLETE = true;
                    break;
                }
                else if (data[0] == DIAGNOSISFAILED[0] && data[1] == DIAGNOSISFAILED[1])
                {
                    data = TCP.Receive(data[2]);
                    if (data == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }
                    var msg = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == data[0]).Select(error => error.ErrorDescription);
                    if (msg.Count() != 0)
                    {
                        rueck.ERROR = msg.First();
                    }
                    else
                    {
                        // Falls back to the entry for error byte 0x01; First throws if the list
                        // has no such entry.
                        rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                    }
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                    rueck.VORGANGSSTATUS = false;
                    break;
                }

                data = TCP.Receive(data[2]);
                if (data == null)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // Each text record is acknowledged before the next header is read.
                TCP.Send(OK);

                rueck.Beleg.Add(CONVERT.toText(data));
            }

            // Sent once after either the completion or the failure header; the earlier returns
            // skip it.
            TCP.Send(OK);

            return rueck;
        }

        private void SetTimer()
        {
            // TIMEOUT must be at least 1, because an interval of 0 makes System.Timers.Timer
            // throw.
            TimeoutTimer.Interval = TIMEOUT * 1000;
            TimeoutTimer.Elapsed -= OnTimedEvent;
            TimeoutTimer.Elapsed += OnTimedEvent;
            TimeoutTimer.AutoReset = true;
            TimeoutTimer.Enabled = true;

            // The receipt wait fires one second earlier than the first wait, but at least every
            // second, so a TIMEOUT of 1 still gives a valid interval. It runs only in the receipt
            // loop, so the two timers never spend the shared ticks at the same time.
            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutBeleg.Elapsed -= OnTimedEventBeleg;
            TimeoutBeleg.Elapsed += OnTimedEventBeleg;
            TimeoutBeleg.AutoReset = true;
            TimeoutBeleg.Enabled = false;
        }
        private void OnTimedEvent(Object source, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO--;
                TCP.Send(SENDINTERMEDIATE);
            }
            else
            {
                ABORT = true;
                TimeoutTimer.Stop();
            }
        }
        /// <summary>
        /// Unlike OnTimedEvent it sends nothing; it only spends the allowance and then raises
        /// ABORT.
        /// </summary>
        private void OnTimedEventBeleg(Object source, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO--;
            }
            else
            {
                ABORT = true;
                TimeoutBeleg.Stop();
            }
        }
    }
}
