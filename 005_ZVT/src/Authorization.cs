/*
 * Runs one payment authorization with a terminal over a TCP connection and collects the outcome in
 * a Rueckgabe object. SendTransaction builds a request from the amount, timeout and status limit,
 * sends it, and requires an exact 80 00 00 reply. It then reads frames made of a three-byte header
 * plus as many data bytes as the header's third byte gives. A status block is walked tag by tag to
 * fill result code, card data and receipt number, and a receipt loop then collects text until a
 * completion or failure frame. The two timers spend the MAXSTATUSINFO allowance on their own
 * threads and set ABORT, which every receive loop polls.
 */
using System;
using System.Timers;
using System.IO.Ports;
using System.Linq;
using System.Net.Sockets;

namespace ZVT
{
    /// <summary>
    /// Per-transaction state lives in fields so the timer handlers can reach it; SendTransaction
    /// overwrites them at the start of each call, so overlapping calls on one instance would share
    /// one state.
    /// </summary>
    internal class Authorization
    {
        /// <summary>
        /// Runs while the request and the status frames are awaited; each tick either sends
        /// SENDINTERMEDIATE or, once the allowance is spent, sets ABORT. With TIMEOUT 60 a tick
        /// falls every 59 000 ms.
        /// </summary>
        private Timer TimeoutTimer = new System.Timers.Timer();
        /// <summary>
        /// Runs only while a receipt header is awaited; it counts down the same allowance but sends
        /// nothing.
        /// </summary>
        private Timer TimeoutBeleg = new System.Timers.Timer();
        /// <summary>
        /// A single result object per instance, so every call returns the same reference, and a
        /// later call changes what an earlier caller holds.
        /// </summary>
        Rueckgabe RUECK = new Rueckgabe();

        byte[] AMOUNT = new byte[6];
        byte[] CURRENCYCODE = new byte[2];

        byte[] SENDINTERMEDIATE = new byte[] { 0x84, 0x9C, 0x00 };
        /// <summary>
        /// Compared in full with SequenceEqual, whereas the two-byte constants below are matched
        /// against only the first two header bytes.
        /// </summary>
        byte[] OK               = new byte[] { 0x80, 0x00, 0x00 };
        byte[] ABBRUCH          = new byte[] { 0x84, 0xFF, 0x00 };
        byte[] COMPLETIONBYTE = new byte[] { 0x06, 0x0F };
        byte[] TRANSACTIONFAILED  = new byte[] { 0x06, 0x1E };
        byte[] STATUSINFORMATION = new byte[] { 0x04, 0x0F };
        byte[] ABORTBYTE = new byte[] { 0x06, 0xB6, 0x00 };
        byte[] BELEGBYTE = new byte[] { 0x06, 0xD1 };

        private TCPConnection TCP;
        private Converter CONVERT;
        private ErrorCodeList ERRORCODELISTE;

        byte TIMEOUT;
        /// <summary>
        /// Shared countdown of timer ticks still allowed; the handlers decrement it on the timer
        /// thread and the receipt loop resets it for each message.
        /// </summary>
        byte MAXSTATUSINFO;
        bool COMPLETION;
        /// <summary>
        /// Set by either timer handler once the countdown is at zero; every receive loop polls it
        /// to stop waiting.
        /// </summary>
        bool ABORT;

        bool isText;

        private void SetTimer()
        {
            // Both intervals are TIMEOUT-1 seconds, and at least one second, so a TIMEOUT of 0 or 1
            // still gives a valid interval.
            TimeoutTimer.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;    // 60-1 Sekunden, da bereits 1 Sek vergangen ist.
            // The handler is removed before it is added, so a later call on the same instance
            // still runs it once per tick.
            TimeoutTimer.Elapsed -= OnTimedEvent;
            TimeoutTimer.Elapsed += OnTimedEvent;
            TimeoutTimer.AutoReset = true;
            TimeoutTimer.Enabled = true;

            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;    // 60-1 Sekunden, da bereits 1 Sek vergangen ist.
            TimeoutBeleg.Elapsed -= OnTimedEventBeleg;
            TimeoutBeleg.Elapsed += OnTimedEventBeleg;
            TimeoutBeleg.AutoReset = true;
            // The receipt timer runs only in the receipt loop, so the two never spend the shared
            // allowance at the same time.
            TimeoutBeleg.Enabled = false;
            // Clears the flags the receipt loop and the caller read, after SetRueckgabe has run in
            // SendTransaction.
            COMPLETION = false;
            RUECK.VORGANGSSTATUS = false;
            RUECK.ERROR = "";
        }

        void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
        {
            // Example: with MAXSTATUSINFO 2 the first two ticks only count down, and the third
            // sets ABORT and stops this timer.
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

        void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            // Example: with MAXSTATUSINFO 3 and TIMEOUT 60, SENDINTERMEDIATE goes out after about
            // 59, 118 and 177 seconds, and the tick after that sets ABORT instead.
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
        /// Reads a length written as digits, one digit per byte, by subtracting 240 from each byte
        /// and joining the decimal results. Example: F0 F5 gives "05", so length 5. A byte below
        /// 240 yields a minus sign in the text, so parsing fails or gives a negative number, and
        /// both return false. It also returns false when the digits would run past the buffer.
        /// </summary>
        private static bool TryReadLength(byte[] data, int index, int digits, out int length)
        {
            length = 0;
            if (index < 0 || index + digits > data.Length)
                return false;
            string text = "";
            for (int d = 0; d < digits; d++)
                text += (data[index + d] - 240).ToString();
            return int.TryParse(text, out length) && length >= 0;
        }

        //AUTHORIZATION
        public Rueckgabe SendTransaction(TCPConnection pTcp, ErrorCodeList pErrorCodeListe, Converter pConvert, byte[] pAmount, byte[] pCurrencyCode, byte pTimeout, byte pMaxStatusInfo, string pPrintByEcr)
        {
            // Blocks until the terminal finishes or a timer sets ABORT, and always returns RUECK;
            // VORGANGSSTATUS is true only when a status block carried a zero result code. pAmount
            // must hold at least six bytes, since exactly six are copied into the request.
            byte[] HEADER;
            byte[] FIELD;
            byte[] DATA;

            TCP = pTcp;
            ERRORCODELISTE = pErrorCodeListe;
            CONVERT = pConvert;

            AMOUNT = pAmount;
            CURRENCYCODE = pCurrencyCode;
            TIMEOUT = pTimeout;
            MAXSTATUSINFO = pMaxStatusInfo;

            ABORT = false;

            RUECK.SetRueckgabe();

            // The third byte, 0x0B, equals the eleven bytes that follow it, the same layout the
            // receive side reads, where the third header byte gives the data length.
            byte[] SENDDATA = new byte[]{0x06, 0x01, 0x0B, 0x04, AMOUNT[0], AMOUNT[1], AMOUNT[2], AMOUNT[3], AMOUNT[4], AMOUNT[5], 0x01, TIMEOUT, 0x02, MAXSTATUSINFO};

            // SetTimer must run before Start, because it sets the interval, the handler and the
            // cleared flags the loops below depend on.
            SetTimer();
            TimeoutTimer.Start();

            // The send result is only recorded; a failed send still leads into the wait, which
            // then ends through the timer's ABORT.
            RUECK.SENDESTATUS = TCP.Send(SENDDATA);

            do
            {
                // A null from Receive is treated as nothing yet and retried in a tight loop until
                // a header arrives or ABORT is set.
                HEADER = TCP.Receive(3);
            } while (HEADER == null && !ABORT);

            // Any first reply other than exactly 80 00 00 ends the call the same way a timeout
            // does, with ABORTBYTE sent.
            if (HEADER == null || !HEADER.SequenceEqual(OK) || ABORT)
            {
                TimeoutTimer.Stop();
                TCP.Send(ABORTBYTE);
                RUECK.VORGANGSSTATUS = false;
                return RUECK;
            }

            do
            {
                do
                {
                    HEADER = TCP.Receive(3);
                } while (HEADER == null && !ABORT);

                if (ABORT)
                {
                    TCP.Send(ABORTBYTE);
                    RUECK.VORGANGSSTATUS = false;
                    return RUECK;
                }

                do
                {
                    // The data length is the header's third byte, so one frame carries at most 255
                    // data bytes.
                    DATA = TCP.Receive(HEADER[2]);
                } while (DATA == null && !ABORT);

                if (ABORT)
                {
                    TCP.Send(ABORTBYTE);
                    RUECK.VORGANGSSTATUS = false;
                    return RUECK;
                }
                // An intermediate status (04 FF), sent while the customer is busy at the
                // terminal, is acknowledged, and the next message is read in its place.
            } while (HEADER[0] == 0x04 && HEADER[1] == 0xFF && TCP.Send(OK));

            // From here on no further intermediate messages are sent, because the final reply to
            // the request has arrived.
            TimeoutTimer.Stop(); 

            // Any header other than the status or failure codes skips both branches and goes
            // straight to the receipt loop.
            if (HEADER[0] == STATUSINFORMATION[0] && HEADER[1] == STATUSINFORMATION[1])
            {
                // Each case moves i onto the last byte of its field, and the i++ at the end of the
                // loop steps onto the next tag. Example: tag 0x04 at i=0 moves i to 6, then 7, so
                // the tag and six data bytes are passed over.
                int i = 0;
                while (i < DATA.Length)
                {
                    int LL = 0;

                    switch (DATA[i])
                    {
                        case 0x01:
                        case 0x02:
                        case 0x03:
                        case 0x05:
                        case 0x19:
                        case 0x72:
                        case 0x73:
                        case 0x74:
                        case 0x75:
                        case 0x8C:
                        case 0xA0:
                        case 0xD0:
                        case 0xD2:
                        case 0xD3:
                        case 0xE0:
                        case 0xE8:
                        case 0xEA:
                        case 0xF0:
                        case 0xF9:
                        case 0xFA:
                        case 0xFB:
                        case 0xFC:
                        case 0xFD:
                            // These tags carry one data byte; a tag with no case advances by the
                            // loop's i++ alone, as a single byte.
                            i = i + 1;
                            break;
                        case 0x04:
                            i = i + 6;
                            break;
                        case 0x06:
                            if (i + 1 >= DATA.Length)
                            {
                                // Setting i to the buffer length ends the scan when a field would
                                // run past the end; the same step is used in every guarded case
                                // below.
                                i = DATA.Length;
                                break;
                            }
                            int LEN = DATA[i + 1];
                            // Walks the LEN bytes of the nested block with its own index ii, which
                            // the nested cases move forward; both bounds stop the walk at the end
                            // of the block or of the buffer. Then i moves onto the block's last
                            // byte, so the whole container is skipped.
                            for (int ii = 2; ii < LEN + 2 && i + ii < DATA.Length; ii++)
                            {
                                switch (DATA[i + ii])
                                {
                                    case 0x01:
                                        ii = ii + 1;
                                        break;
                                    case 0x0B:
                                    case 0x0C:
                                        ii = ii + 3;
                                        break;
                                    case 0x22:
                                        if (!TryReadLength(DATA, i + ii + 1, 2, out LL))
                                        {
                                            ii = LEN + 2;
                                            break;
                                        }
                                        ii = ii + (LL + 2);
                                        break;
                                }
                            }
                            i = i + LEN + 1;

                            break;
                        case 0x0B:
                        case 0x0C:
                        case 0x37:
                        case 0x3D:
                        case 0x88:
                        case 0xAA:
                            i = i + 3;
                            break;
                        case 0x0D:
                        case 0x0E:
                        case 0x17:
                        case 0x3A:
                        case 0x49:
                            i = i + 2;
                            break;
                        case 0x22:
                        case 0x23:
                        case 0x2D:
                        case 0x9A:
                        case 0xA7:
                        case 0xD1:
                        case 0xE1:
                        case 0xE2:
                        case 0xE3:
                        case 0xE4:
                        case 0xE5:
                        case 0xE6:
                        case 0xE7:
                        case 0xE9:
                        case 0xF1:
                        case 0xF2:
                        case 0xF3:
                        case 0xF4:
                        case 0xF5:
                        case 0xF6:
                        case 0xF7:
                        case 0xF8:
                            // The two digit bytes come first. Example: tag at i, bytes F1 F2 give
                            // LL 12, i moves to i+14, and i++ lands past the tag, the two length
                            // bytes and the twelve data bytes.
                            if (!TryReadLength(DATA, i + 1, 2, out LL))
                            {
                                i = DATA.Length;
                                break;
                            }
                            i = i + (LL + 2);
                            break;
                        case 0x24:
                        case 0x2E:
                        case 0x3C:
                        case 0x60:
                        case 0xAF:
                            // Same as the two-digit case but with three length bytes, so the field
                            // spans LL+4 bytes including its tag.
                            if (!TryReadLength(DATA, i + 1, 3, out LL))
                            {
                                i = DATA.Length;
                                break;
                            }
                            i = i + (LL + 3);
                            break;
                        case 0x27:
                            if (i + 1 >= DATA.Length)
                            {
                                i = DATA.Length;
                                break;
                            }
                            // A zero result code marks the transaction as successful; the block is
                            // acknowledged once, after the scan. Any other value is looked up as
                            // error text.
                            if (DATA[i + 1] == 0)
                            {
                                RUECK.VORGANGSSTATUS = true;
                            }
                            else
                            {
                                // If no entry matches the code, the description stored under
                                // ErrorByte 1 is used; First throws when the list has no such
                                // entry.
                                var UniqueError = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == DATA[i + 1]).Select(error => error.ErrorDescription);
                                if (UniqueError.Count() != 0)
                                {
                                    RUECK.ERROR = UniqueError.First();
                                }
                                else
                                {
                                    RUECK.ERROR = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 1).Select(error => error.ErrorDescription).First();
                                }
                                RUECK.VORGANGSSTATUS = false;
                            }
                            i = i + 1;
                            break;
                        case 0x29:
                        case 0x70:
                        case 0x71:
                            i = i + 4;
                            break;
                        case 0x2A:
                            i = i + 15;
                            break;
                        case 0x3B:
                        case 0xEB:
                            i = i + 8;
                            break;
                        case 0x41:
                            if (i + 1 >= DATA.Length)
                            {
                                i = DATA.Length;
                                break;
                            }
                            RUECK.CARDTYPE[1] = DATA[i + 1];
                            i = i + 1;
                            break;
                        case 0x87:
                            if (i + 2 >= DATA.Length)
                            {
                                i = DATA.Length;
                                break;
                            }
                            // Turns the two bytes into hex digits without separators. Example: 00
                            // 42 becomes "00-42" from BitConverter and then "0042".
                            FIELD = new byte[] { DATA[i + 1], DATA[i + 2] };
                            RUECK.BELEGNUMMER_HAENDLER = BitConverter.ToString(FIELD).Replace("-", string.Empty);
                            i = i + 2;
                            break;
                        case 0x8A:
                            if (i + 1 >= DATA.Length)
                            {
                                i = DATA.Length;
                                break;
                            }
                            RUECK.CARDTYPE[0] = (DATA[i + 1]);
                            i = i + 1;
                            break;
                        case 0x8B:
                            if (!TryReadLength(DATA, i + 1, 2, out LL))
                            {
                                i = DATA.Length;
                                break;
                            }

                            // Copies up to LL bytes that follow the two length bytes and clamps the
                            // count to the bytes left, so a short frame gives a shorter name and
                            // does not throw.
                            FIELD = new byte[Math.Min(LL, DATA.Length - (i + 3))];
                            for (int ii = 0; ii < FIELD.Length; ii++)
                                FIELD[ii] = DATA[i + ii + 3];

                            RUECK.CARDNAME = CONVERT.toText(FIELD);
                            i = i + (LL + 2);
                            break;
                        case 0xBA:
                            i = i + 5;
                            break;
                    }
                    i++;
                }

                // The status block is acknowledged once, after the whole scan, whatever tags it
                // held.
                TCP.Send(OK);
            }
            else if (HEADER[0] == TRANSACTIONFAILED[0] && HEADER[1] == TRANSACTIONFAILED[1])
            {
                // The first data byte is the error code; an empty DATA matches nothing and falls
                // back to the ErrorByte 1 entry.
                var UniqueError = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => DATA.Length > 0 && error.ErrorByte == DATA[0]).Select(error => error.ErrorDescription);
                if (UniqueError.Count() != 0)
                {
                    RUECK.ERROR = UniqueError.First();
                }
                else
                {
                    RUECK.ERROR = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 1).Select(error => error.ErrorDescription).First();
                }
                RUECK.VORGANGSSTATUS = false;
                // No receipt follows a failed reply, so the receipt is marked complete and the
                // method returns after acknowledging.
                RUECK.BELEGCOMPLETE = true;
                TCP.Send(OK);
                return RUECK;
            }

            // COMPLETION was cleared in SetTimer, and only a completion or failure header sets it.
            while (!COMPLETION)
            {
                // Each receipt message gets the full allowance again, so the timeout limits the
                // gap between messages, not the receipt as a whole.
                MAXSTATUSINFO = pMaxStatusInfo;
                TimeoutBeleg.Start();

                do
                {
                    HEADER = TCP.Receive(3);
                } while (HEADER == null && !ABORT);
                TimeoutBeleg.Stop();

                // An empty header also counts as an abort here, so ABORTBYTE is sent and the
                // result is marked unsuccessful.
                if (HEADER == null || ABORT)
                {
                    TCP.Send(ABORTBYTE);
                    RUECK.VORGANGSSTATUS = false;
                    return RUECK;
                }

                // The completion frame's data bytes are not read; the loop ends and the single OK
                // after it acknowledges it.
                if (HEADER[0] == COMPLETIONBYTE[0] && HEADER[1] == COMPLETIONBYTE[1])
                {
                    COMPLETION = true;
                    RUECK.BELEGCOMPLETE = true;
                    break;
                }

                if (HEADER[0] == TRANSACTIONFAILED[0] && HEADER[1] == TRANSACTIONFAILED[1])
                {
                    // Unlike the other reads, this one is tried once, and a null result aborts the
                    // call.
                    DATA = TCP.Receive(HEADER[2]);
                    if (DATA == null)
                    {
                        TCP.Send(ABORTBYTE);
                        RUECK.VORGANGSSTATUS = false;
                        return RUECK;
                    }
                    var UniqueError = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => DATA.Length > 0 && error.ErrorByte == DATA[0]).Select(error => error.ErrorDescription);
                    if (UniqueError.Count() != 0)
                    {
                        RUECK.ERROR = UniqueError.First();
                    }
                    else
                    {
                        RUECK.ERROR = ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 1).Select(error => error.ErrorDescription).First();
                    }
                    RUECK.VORGANGSSTATUS = false;
                    COMPLETION = true;
                    RUECK.BELEGCOMPLETE = true;
                    break;
                }

                DATA = TCP.Receive(HEADER[2]);
                if (DATA == null)
                {
                    // This return sends neither ABORTBYTE nor OK, and leaves VORGANGSSTATUS as the
                    // status block set it.
                    RUECK.BELEGCOMPLETE = false;
                    return RUECK;
                }

                // Only receipt frames are acknowledged and kept as text; data of any other header
                // is read and dropped without a reply.
                if (HEADER[0] == BELEGBYTE[0] && HEADER[1] == BELEGBYTE[1])
                {
                    TCP.Send(OK);
                    RUECK.Beleg.Add(CONVERT.toText(DATA));
                }
            }

            // Acknowledges whichever frame ended the receipt loop, completion or failure.
            TCP.Send(OK);
            return RUECK;
        }
    }
}
