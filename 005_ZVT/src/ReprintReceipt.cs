/*
 * Runs a receipt reprint exchange with a payment terminal over a TCP connection and gathers the
 * returned receipt lines into a result object. DoReprintReceipt sends one request, waits for a
 * three-byte acknowledgement and then reads three-byte headers in a loop until a completion or
 * failure header arrives. Two timers share the MAXSTATUSINFO countdown and the ABORT flag with
 * that loop, running on timer threads. SetTimer must run before the request is sent so that both
 * timers have their intervals and handlers set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace ZVT
{
    class ReprintReceipt
    {
        TCPConnection TCP;
        readonly Timer TimeoutTimer = new Timer();
        readonly Timer TimeoutBeleg = new Timer();
        /// <summary>
        /// Tick budget left before ABORT is set; it is reset to the caller's value before each
        /// receipt line is awaited.
        /// </summary>
        byte MAXSTATUSINFO;
        byte TIMEOUT;
        bool COMPLETION;
        /// <summary>
        /// Set only by the timer handlers and polled by the receive loop, so a quiet terminal ends
        /// the wait.
        /// </summary>
        bool ABORT;
        Rueckgabe rueck = new Rueckgabe();

        byte[] OK = new byte[] { 128, 0, 0 };
        byte[] COMPLETIONBYTE = new byte[] { 06, 0xf };
        byte[] FAILED = new byte[] { 06, 0x1e };
        byte[] ABORTBYTE = new byte[] { 06, 0xb6, 0x00 };
        byte[] SENDINTERMEDIATE = new byte[] { 0x84, 0x9c, 0x00 };

        public Rueckgabe DoReprintReceipt(TCPConnection pTcp,Converter pConvert, ErrorCodeList pErrorCodeList, byte[] pTerminalPassword, byte[] pFrom, byte[] pTo, byte pMaxStatusInfo, byte pTimeout, string pPrintByEcr)
        {
            TCP = pTcp;
            MAXSTATUSINFO = pMaxStatusInfo;
            TIMEOUT = pTimeout;
            COMPLETION = false;
            ABORT = false;

            rueck.SetRueckgabe();

            // The first three bytes are fixed; then come three password bytes and two bytes each
            // for the start and end of the range, so the arrays must be at least that long.
            byte[] buffer = { (byte)0x06, (byte)0x12, (byte)0x07, pTerminalPassword[0], pTerminalPassword[1], pTerminalPassword[2], pFrom[0], pFrom[1], pTo[0], pTo[1] };
            SetTimer();
            rueck.SENDESTATUS = TCP.Send(buffer);
            byte[] receive;
            if ((receive = TCP.Receive(3)) == null)
            {
                TimeoutTimer.Stop();
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }
            // Only an exact 128, 0, 0 reply counts as acceptance; any other reply ends the call
            // with a failed status.
            if (receive.SequenceEqual(OK) == false)
            {
                TimeoutTimer.Stop();
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }
            TimeoutTimer.Stop();

            do
            {
                MAXSTATUSINFO = pMaxStatusInfo;

                TimeoutBeleg.Start();
                // Null receives are retried until data arrives or the receipt timer has used up
                // its tick budget and raised ABORT.
                do
                {
                    receive = TCP.Receive(3);
                } while (receive == null && ABORT != true);
                TimeoutBeleg.Stop();

                if (receive == null || ABORT == true)
                {
                    // The abort message is sent before returning, both on a missing reply and when
                    // ABORT was raised.
                    TCP.Send(ABORTBYTE);
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // Only the first two header bytes are compared; the third byte is ignored here.
                if (receive[0] == COMPLETIONBYTE[0] && receive[1] == COMPLETIONBYTE[1])
                {
                    COMPLETION = true;
                    rueck.VORGANGSSTATUS = true;
                    rueck.BELEGCOMPLETE = true;
                }
                else if (receive[0] == FAILED[0] && receive[1] == FAILED[1])
                {
                    byte[] second;
                    // The third header byte gives the length of the body that follows.
                    if ((second = TCP.Receive(receive[2])) == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }

                    IEnumerable<string> ErrorDescription;
                    ErrorDescription = from ErrorCode error in pErrorCodeList.ErrorMessages.Cast<ErrorCode>() where error.ErrorByte == second[0] select error.ErrorDescription;

                    if (ErrorDescription.Count() != 0)
                    {
                        rueck.ERROR = ErrorDescription.First().ToString();
                    }
                    else
                    {
                        // An error byte with no match in the list falls back to the description
                        // stored for 0x01.
                        rueck.ERROR = (from ErrorCode error in pErrorCodeList.ErrorMessages.Cast<ErrorCode>() where error.ErrorByte == 0x01 select error.ErrorDescription).First().ToString();
                    }
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                    rueck.VORGANGSSTATUS = false;
                    // Leaving the loop with break still reaches the final acknowledgement below.
                    break;
                }
                else
                {
                    byte[] second;
                    if ((second = TCP.Receive(receive[2])) == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }

                    // Each receipt line is acknowledged before the next header is read.
                    TCP.Send(OK);
                    rueck.Beleg.Add(pConvert.toText(second));
                }
            } while (COMPLETION == false);

            TCP.Send(OK);
            return rueck;
        }

        private void SetTimer()
        {
            // For example, TIMEOUT 5 gives 4000 ms; TIMEOUT 0 or 1 gives at least 1000 ms, because
            // Interval has to be above zero.
            TimeoutTimer.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutTimer.Elapsed -= OnTimedEvent;
            TimeoutTimer.Elapsed += OnTimedEvent;
            TimeoutTimer.AutoReset = true;
            TimeoutTimer.Enabled = true;
            // The receipt timer starts only in the line loop, after TimeoutTimer has stopped.
            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutBeleg.Elapsed -= OnTimedEventBeleg;
            TimeoutBeleg.Elapsed += OnTimedEventBeleg;
            TimeoutBeleg.AutoReset = true;
            TimeoutBeleg.Enabled = false;
            COMPLETION = false;
            rueck.VORGANGSSTATUS = false;
        }
        /// <summary>
        /// With MAXSTATUSINFO 2, the first two ticks each send an intermediate status and count
        /// down, and the third tick raises ABORT and stops this timer.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO == 0)
            {
                ABORT = true;
                TimeoutTimer.Stop();
            }
            else
            {
                MAXSTATUSINFO--;
                TCP.Send(SENDINTERMEDIATE);
            }
        }
        /// <summary>
        /// Unlike the request timer, this handler sends nothing on a tick; it only counts down and
        /// then raises ABORT.
        /// </summary>
        private void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO == 0)
            {
                ABORT = true;
                TimeoutBeleg.Stop();
            }
            else
            {
                MAXSTATUSINFO--;
            }
        }
    }
}
