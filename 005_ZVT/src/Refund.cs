/*
 * Runs one refund on a payment terminal over a TCP connection and returns the outcome in a
 * Rueckgabe. DoRefund sends the refund telegram and waits for the terminal's 80 00 00 reply. It
 * then reads messages as a 3-byte header plus a data block whose length is the header's third
 * byte. A 04 0F status block is scanned tag by tag for the result code, receipt number, card type
 * and card name, while a 06 1E block records an error instead. Receipt lines then follow until 06
 * 0F or 06 1E ends the run. Two System.Timers.Timer instances share MAXSTATUSINFO and raise ABORT,
 * which every polling loop checks.
 */
using System;
using System.Linq;
using System.Timers;

namespace ZVT
{
    /// <summary>
    /// The fields are shared between DoRefund and the timer handlers, and they are overwritten at
    /// the start of each DoRefund call.
    /// </summary>
    class Refund
    {
        /// <summary>
        /// Ticks every TIMEOUT seconds while DoRefund waits for the terminal's first replies; each
        /// tick spends one unit of MAXSTATUSINFO.
        /// </summary>
        Timer TimeoutTimer = new Timer();
        /// <summary>
        /// Ticks while a receipt line is awaited; its handler only counts MAXSTATUSINFO down and
        /// sends nothing.
        /// </summary>
        Timer TimeoutBeleg = new Timer();
        private TCPConnection TCP;
        /// <summary>
        /// Seconds between TimeoutTimer ticks; DoRefund copies it from pTimeout before SetTimer
        /// reads it.
        /// </summary>
        private byte TIMEOUT;
        /// <summary>
        /// Ticks left before a timeout aborts the run. DoRefund writes it, and the timer handlers
        /// decrement it on the thread-pool threads that System.Timers uses.
        /// </summary>
        private byte MAXSTATUSINFO;
        /// <summary>
        /// Ends the receipt loop once a 06 0F or 06 1E header has arrived.
        /// </summary>
        private bool COMPLETION;
        /// <summary>
        /// Set only by the timer handlers when MAXSTATUSINFO is used up; each polling loop in
        /// DoRefund stops waiting when it sees it.
        /// </summary>
        private bool ABORT;
        /// <summary>
        /// This one object gets SetRueckgabe and is returned by every DoRefund call on this
        /// instance.
        /// </summary>
        Rueckgabe rueck = new Rueckgabe();

        /// <summary>
        /// STATUSINFORMATION, FAILED and COMPLETIONBYTE are matched on their first two bytes only,
        /// because a header's third byte is the data length.
        /// </summary>
        byte[] STATUSINFORMATION = new byte[] { 0x04, 0x0F };
        /// <summary>
        /// OnTimedEvent sends this on each tick while MAXSTATUSINFO is above zero.
        /// </summary>
        byte[] SENDINTERMEDIATE = new byte[] { 0x84, 0x9C, 0x00 };
        /// <summary>
        /// OK is both the first reply DoRefund expects, compared over all three bytes, and the
        /// acknowledgement it sends for received messages.
        /// </summary>
        byte[] OK = new byte[] { 0x80, 0x00, 0x00 };
        byte[] ABBRUCH = new byte[] { 0x84, 0xFF, 0x00 };
        byte[] FAILED = new byte[] { 0x06, 0x1E };
        byte[] COMPLETIONBYTE = new byte[] { 0x06, 0x0F };
        /// <summary>
        /// Sent when the first reply is not OK, or when a wait for a header is ended by ABORT.
        /// </summary>
        byte[] ABORTBYTE = new byte[] { 0x06, 0xB6, 0x00 };
        /// <summary>
        /// pPasswd needs at least 3 bytes, pAmount at least 6 and pCurrencyCode at least 2, since
        /// the telegram indexes them directly. pTimeout must be at least 1, because SetTimer sets
        /// the interval to pTimeout * 1000 ms and Timer rejects zero. In this method,
        /// VORGANGSSTATUS is set true only by a scanned 0x27 tag with code 0x00.
        /// </summary>
        public Rueckgabe DoRefund(TCPConnection pTcp, Converter pConvert, byte[] pPasswd, byte[] pAmount, byte[] pCurrencyCode, byte pMaxStatusInfo, byte pTimeout, ErrorCodeList pErrorCodeListe, String pPrintByEcr)
        {
            rueck.SetRueckgabe();
            // COMPLETION and ABORT are reset here because the timer handlers leave ABORT set and
            // the same instance can run again.
            this.COMPLETION = false;
            this.TIMEOUT = pTimeout;
            this.MAXSTATUSINFO = pMaxStatusInfo;
            this.TCP = pTcp;
            this.ABORT = false;

            // The telegram is 06 31 and a length byte 0x0D, then three password bytes, tag 0x04
            // with six amount bytes and tag 0x49 with two currency bytes. The length counts the 3
            // + 1 + 6 + 1 + 2 = 13 bytes after it.
            byte[] Telegram = { 0x06, 0x31, 0x0D, pPasswd[0], pPasswd[1], pPasswd[2], 0x04, pAmount[0], pAmount[1], pAmount[2], pAmount[3], pAmount[4], pAmount[5], 0x49, pCurrencyCode[0], pCurrencyCode[1] };

            // The result of Send is kept in SENDESTATUS, and the method goes on to wait for a
            // reply whatever that result is.
            this.rueck.SENDESTATUS = TCP.Send(Telegram);
            // Only TimeoutTimer runs in this first phase; TimeoutBeleg starts in the receipt loop.
            SetTimer();
            TimeoutTimer.Start();
            byte[] ResultHeader;
            // Polls until three header bytes arrive or a timer sets ABORT; ResultHeader stays null
            // only in the second case.
            while ((ResultHeader = TCP.Receive(3)) == null && !ABORT) { }

            // Any first reply other than exactly 80 00 00 counts as a refusal, and the terminal is
            // sent ABORTBYTE.
            if (ResultHeader == null || !ResultHeader.SequenceEqual(OK) || ABORT)
            {
                TimeoutTimer.Stop();
                TCP.Send(ABORTBYTE);
                this.rueck.VORGANGSSTATUS = false;
                return this.rueck;
            }

            byte[] ResultData;
            do
            {
                while ((ResultHeader = TCP.Receive(3)) == null && !ABORT) { }

                // ABORT is checked before ResultHeader[2] is used, because the header is still
                // null when the poll ended on ABORT.
                if (ABORT)
                {
                    this.rueck.VORGANGSSTATUS = false;
                    return this.rueck;
                }

                // The header's third byte gives the data length, so a header 04 0F 2A is followed
                // by a wait for 42 bytes.
                while ((ResultData = TCP.Receive(ResultHeader[2])) == null && !ABORT) { }

                if (ABORT)
                {
                    this.rueck.VORGANGSSTATUS = false;
                    return this.rueck;
                }
                // An intermediate status (04 FF), sent while the customer is busy at the terminal,
                // is acknowledged, and the next message is read in its place.
            } while (ResultHeader[0] == 0x04 && ResultHeader[1] == 0xFF && TCP.Send(OK));

            // Once a message other than 04 FF has arrived the intermediate ticks end here; from
            // now on, the receipt loop uses TimeoutBeleg.
            TimeoutTimer.Stop();

            // The scan walks the tag list. Each case moves i onto the last byte of its tag's
            // value, so the for loop's i++ lands on the next tag; for example, tag 0x04 at i = 0
            // moves i to 6, and the next tag is read at 7. A byte with no case is passed over as a
            // tag with no value.
            if (ResultHeader[0] == STATUSINFORMATION[0] && ResultHeader[1] == STATUSINFORMATION[1])
            {
                // lenInhalt holds the decoded length of the current variable-length tag, and
                // lastPos holds the position of the previous tag.
                int lenInhalt = 0;
                String lenInhalt1 = "";
                String lenInhalt2 = "";
                int lastPos = 0;

                try
                {
                for (int i = 0; i < ResultData.Count(); i++)
                {
                    // i can move backwards only when a length byte lies below 0xF0. For example,
                    // 0xEB 0xF3 decode to "-5" and "3", which join to -53, so i drops and the
                    // block is rejected here before it is indexed.
                    if (i < lastPos)
                    {
                        this.rueck.VORGANGSSTATUS = false;
                        return this.rueck;
                    }
                    lastPos = i;

                    switch (ResultData[i])
                    {
                        case 0x01:
                            i++;
                            break;
                        case 0x02:
                            i++;
                            break;
                        case 0x03:
                            i++;
                            break;
                        case 0x04:
                            i = i + 6;
                            break;
                        case 0x05:
                            i++;
                            break;
                        case 0x06:
                            // This walks the entries inside a 0x06 container with its own index ix,
                            // from the first entry after the length byte. i then moves onto the
                            // container's last byte, so the whole container is skipped.
                            for (int ii = ResultData[i + 1], ix = 2; ix < ii + 2; ix++)
                            {
                                // Inner tags are matched at i + ix; of the cases, only 0x01, 0x0B,
                                // 0x0C and 0x22 move ix past a value.
                                switch (ResultData[i + ix])
                                {
                                    case 0x01:
                                        ix++;
                                        break;
                                    case 0x0B:
                                        ix = ix + 3;
                                        break;
                                    case 0x0C:
                                        ix = ix + 3;
                                        break;
                                    case 0x13:
                                        break;
                                    case 0x14:
                                        break;
                                    case 0x15:
                                        break;
                                    case 0x1F:
                                        switch (ResultData[i + ix + 2])
                                        {
                                            case 0x08:
                                                break;
                                            case 0x09:
                                                break;
                                            case 0x0A:
                                                break;
                                            case 0x0B:
                                                break;
                                            case 0x13:
                                                break;
                                            case 0x14:
                                                break;
                                            case 0x15:
                                                break;
                                            case 0x16:
                                                break;
                                            case 0x17:
                                                break;
                                            default:
                                                break;
                                        }
                                        break;
                                    case 0x20:
                                        break;
                                    case 0x21:
                                        break;
                                    case 0x22:
                                        // Each length byte has the form 0xF<digit>, and the digits
                                        // are joined in decimal. For example, 0xF1 0xF5 gives "1"
                                        // + "5" = 15 content bytes, and ix then skips 15 + 2 bytes.
                                        lenInhalt1 = (int.Parse(ResultData[i + ix + 1].ToString()) - 0xF0).ToString();
                                        lenInhalt2 = (int.Parse(ResultData[i + ix + 2].ToString()) - 0xF0).ToString();
                                        lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                                        ix += lenInhalt + 2;
                                        break;
                                    case 0x2F:
                                        break;
                                    case 0x41:
                                        break;
                                    case 0x42:
                                        break;
                                    case 0x43:
                                        break;
                                    case 0x44:
                                        break;
                                    case 0x45:
                                        break;
                                    case 0x46:
                                        break;
                                    case 0x47:
                                        break;
                                    case 0x4C:
                                        break;
                                    case 0x4D:
                                        break;
                                    case 0x60:
                                        break;
                                    case 0x63:
                                        break;
                                    case 0xE1:
                                        break;
                                    default:
                                        break;
                                }
                            }
                            // ResultData[i + 1] is the container length as a plain byte. With the
                            // tag at i = 10 and a length of 0x05, the content is at 12 to 16, i
                            // becomes 16, and the next outer tag is read at 17.
                            i += ResultData[i + 1] + 1;
                            break;
                        case 0x0B:
                            i = i + 3;
                            break;
                        case 0x0C:
                            i = i + 3;
                            break;
                        case 0x0D:
                            i = i + 2;
                            break;
                        case 0x0E:
                            i = i + 2;
                            break;
                        case 0x17:
                            i = i + 2;
                            break;
                        case 0x19:
                            i = i + 1;
                            break;
                        case 0x22:
                            // ToString gives the byte in decimal, so 0xF1 becomes "241", and 241 -
                            // 0xF0 gives the digit 1. The tag, two length bytes and the content
                            // follow each other, so i moves length + 2 bytes.
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0x23:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0x24:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            // Three length bytes form a three-digit length, so 0xF1 0xF0 0xF2
                            // gives 102 content bytes, and i moves 105.
                            String lenInhalt3 = (int.Parse(ResultData[i + 3].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2 + lenInhalt3);
                            i += lenInhalt + 3;
                            break;
                        case 0x27:
                            // A result code of 0x00 marks the refund as successful; the block is
                            // acknowledged once, after the scan. Any other code is looked up in the
                            // error list.
                            if (ResultData[i + 1] == 0x00)
                            {
                                rueck.VORGANGSSTATUS = true;
                                i++;
                            }
                            else
                            {
                                // The first description whose ErrorByte equals the code is used.
                                // When none matches, the entry for 0x01 stands in, so the list
                                // must hold one; otherwise First throws InvalidOperationException,
                                // which is not among the exceptions caught below.
                                var ErrorList = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == ResultData[i + 1]).Select(error => error.ErrorDescription);
                                if (ErrorList.Count() != 0)
                                {
                                    rueck.ERROR = ErrorList.First();
                                }
                                else
                                {
                                    rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(x => x.ErrorByte == 0x01).Select(x => x.ErrorDescription).First();
                                }
                                rueck.VORGANGSSTATUS = false;
                                i++;
                            }
                            break;
                        case 0x29:
                            i = i + 4;
                            break;
                        case 0x2A:
                            i = i + 15;
                            break;
                        case 0x2D:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0x2E:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            String lenInhalt4 = (int.Parse(ResultData[i + 3].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2 + lenInhalt4);
                            i += lenInhalt + 3;
                            break;
                        case 0x37:
                            i = i + 3;
                            break;
                        case 0x3A:
                            i = i + 2;
                            break;
                        case 0x3B:
                            i = i + 8;
                            break;
                        case 0x3C:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            String lenInhalt5 = (int.Parse(ResultData[i + 3].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2 + lenInhalt5);
                            i += lenInhalt + 3;
                            break;
                        case 0x3D:
                            i = i + 3;
                            break;
                        case 0x49:
                            i = i + 2;
                            break;
                        case 0x60:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            String lenInhalt6 = (int.Parse(ResultData[i + 3].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2 + lenInhalt6);
                            i += lenInhalt + 3;
                            break;
                        case 0x70:
                            i = i + 4;
                            break;
                        case 0x71:
                            i = i + 4;
                            break;
                        case 0x72:
                            i++;
                            break;
                        case 0x73:
                            i++;
                            break;
                        case 0x74:
                            i++;
                            break;
                        case 0x75:
                            i++;
                            break;
                        case 0x87:
                            byte[] cCashRegisterNr = { ResultData[i + 1], ResultData[i + 2] };
                            // BitConverter gives "00-42" for the bytes 0x00 0x42, and removing the
                            // dashes stores "0042".
                            this.rueck.BELEGNUMMER_HAENDLER = BitConverter.ToString(cCashRegisterNr).Replace("-", string.Empty);
                            i += 2;
                            break;
                        case 0x88:
                            i = i + 3;
                            break;
                        case 0x8A:
                            // A value of 0xFF is passed over and leaves CARDTYPE as it was; any
                            // other value is stored in CARDTYPE[1].
                            if (ResultData[i + 1] == 0xFF)
                            {
                                i++;
                            }
                            else
                            {
                                this.rueck.CARDTYPE[1] = ResultData[i + 1];
                                i++;
                            }
                            break;
                        case 0x8B:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);

                            // This copies lenInhalt bytes starting just after the two length bytes.
                            // For example, 0xF0 0xF5 copies 5 bytes.
                            byte[] cCardName = new byte[lenInhalt];

                            for (int ii = 0; ii < lenInhalt; ii++)
                            {
                                cCardName[ii] = ResultData[i + ii + 3];
                            }
                            // pConvert.toText turns the copied bytes into the stored card name,
                            // and i then moves onto the name's last byte.
                            this.rueck.CARDNAME = pConvert.toText(cCardName);
                            i += lenInhalt + 2;
                            break;
                        case 0x8C:
                            i++;
                            break;
                        case 0x9A:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xA0:
                            i++;
                            break;
                        case 0xA7:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xAA:
                            i = i + 3;
                            break;
                        case 0xAF:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            String lenInhalt7 = (int.Parse(ResultData[i + 3].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2 + lenInhalt7);
                            i += lenInhalt + 3;
                            break;
                        case 0xBA:
                            i = i + 5;
                            break;
                        case 0xD0:
                            i++;
                            break;
                        case 0xD1:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xD2:
                            i++;
                            break;
                        case 0xD3:
                            i++;
                            break;
                        case 0xE0:
                            i++;
                            break;
                        case 0xE1:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE2:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE3:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE4:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE5:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE6:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE7:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xE8:
                            i++;
                            break;
                        case 0xE9:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xEA:
                            i++;
                            break;
                        case 0xEB:
                            i = i + 8;
                            break;
                        case 0xF0:
                            i++;
                            break;
                        case 0xF1:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF2:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF3:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF4:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF5:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF6:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF7:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF8:
                            lenInhalt1 = (int.Parse(ResultData[i + 1].ToString()) - 0xF0).ToString();
                            lenInhalt2 = (int.Parse(ResultData[i + 2].ToString()) - 0xF0).ToString();
                            lenInhalt = int.Parse(lenInhalt1 + lenInhalt2);
                            i += lenInhalt + 2;
                            break;
                        case 0xF9:
                            i++;
                            break;
                        case 0xFA:
                            i++;
                            break;
                        case 0xFB:
                            i++;
                            break;
                        case 0xFC:
                            i++;
                            break;
                        case 0xFD:
                            i++;
                            break;
                    }
                }
                }
                catch (Exception ex) when (ex is IndexOutOfRangeException || ex is FormatException || ex is OverflowException)
                {
                    // A length or index running past the block, or a length byte that does not
                    // decode to digits, ends the run as failed, and the block is not acknowledged.
                    this.rueck.VORGANGSSTATUS = false;
                    return this.rueck;
                }

                // The block is acknowledged only after the whole scan has finished.
                TCP.Send(OK);
            }
            else if (ResultHeader[0] == FAILED[0] && ResultHeader[1] == FAILED[1])
            {
                // The Length check makes an empty error block fall back to the 0x01 entry instead
                // of indexing ResultData[0].
                var ErrorList = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => ResultData.Length > 0 && error.ErrorByte == ResultData[0]).Select(error => error.ErrorDescription);
                if (ErrorList.Count() != 0)
                {
                    this.rueck.ERROR = ErrorList.First();
                }
                else
                {
                    this.rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(x => x.ErrorByte == 0x01).Select(x => x.ErrorDescription).First();
                }
                this.rueck.VORGANGSSTATUS = false;

                // No receipt lines are read on this path, so BELEGCOMPLETE is set and the method
                // acknowledges and returns at once.
                this.rueck.BELEGCOMPLETE = true;
                TCP.Send(OK);
                return this.rueck;
            }

            // Headers other than 04 0F and 06 1E also reach this loop, with their data left
            // unscanned. So does a 04 FF header when the Send(OK) in the loop above returned
            // false.
            while (!COMPLETION)
            {
                // The tick budget is restored for every receipt line, so each line gets its own
                // wait. With TIMEOUT 10 and MAXSTATUSINFO 2, the ticks at 9 and 18 seconds count
                // down, and the tick at 27 seconds sets ABORT.
                MAXSTATUSINFO = pMaxStatusInfo;
                TimeoutBeleg.Start();

                while ((ResultHeader = TCP.Receive(3)) == null && !ABORT) { }
                // Stopping as soon as a header arrives keeps ticks from spending budget while the
                // line is read and stored.
                TimeoutBeleg.Stop();

                if (ResultHeader == null || ABORT)
                {
                    TCP.Send(ABORTBYTE);
                    this.rueck.VORGANGSSTATUS = false;
                    return this.rueck;
                }

                // The completion header ends the loop; the OK sent after the loop acknowledges it.
                if (ResultHeader[0] == COMPLETIONBYTE[0] && ResultHeader[1] == COMPLETIONBYTE[1])
                {
                    this.COMPLETION = true;
                    this.rueck.BELEGCOMPLETE = true;
                    break;
                }
                else if (ResultHeader[0] == FAILED[0] && ResultHeader[1] == FAILED[1])
                {
                    // The error data is read with one Receive call, not polled; a null result ends
                    // the run as failed.
                    ResultData = TCP.Receive(ResultHeader[2]);

                    if (ResultData == null)
                    {
                        this.rueck.VORGANGSSTATUS = false;
                        return this.rueck;
                    }

                    var ErrorList = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => ResultData.Length > 0 && error.ErrorByte == ResultData[0]).Select(error => error.ErrorDescription);
                    if (ErrorList.Count() != 0)
                    {
                        this.rueck.ERROR = ErrorList.First();
                    }
                    else
                    {
                        this.rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(x => x.ErrorByte == 0x01).Select(x => x.ErrorDescription).First();
                    }

                    // The OK sent after the loop also acknowledges this error block.
                    this.COMPLETION = true;
                    this.rueck.BELEGCOMPLETE = true;
                    this.rueck.VORGANGSSTATUS = false;
                    break;
                }
                else
                {
                    // As with the error data, a receipt line is read with one Receive call, and
                    // null ends the run as failed.
                    ResultData = TCP.Receive(ResultHeader[2]);

                    if (ResultData == null)
                    {
                        this.rueck.VORGANGSSTATUS = false;
                        return this.rueck;
                    }

                    // Each line is acknowledged before its text is added to Beleg, so Beleg keeps
                    // the lines in arrival order.
                    TCP.Send(OK);
                    rueck.Beleg.Add(pConvert.toText(ResultData));
                }
            }

            // Reached only through a break, after a completion or error header.
            TCP.Send(OK);
            return this.rueck;
        }

        /// <summary>
        /// Configures both timers from TIMEOUT, so it must run after DoRefund has stored pTimeout.
        /// Setting Enabled to true already starts TimeoutTimer here.
        /// </summary>
        private void SetTimer()
        {
            // TIMEOUT is a byte, so the interval lies between 0 and 255000 ms; Timer.Interval
            // rejects 0 with an ArgumentException.
            TimeoutTimer.Interval = TIMEOUT * 1000;
            // The handler is removed before it is added, so each DoRefund on the same instance
            // keeps one subscription to the timer.
            TimeoutTimer.Elapsed -= OnTimedEvent;
            TimeoutTimer.Elapsed += OnTimedEvent;
            // AutoReset keeps the timer ticking every interval until something stops it.
            TimeoutTimer.AutoReset = true;
            TimeoutTimer.Enabled = true;

            // This timer runs one second shorter, but at least every second. With TIMEOUT 10 it
            // fires every 9000 ms, with TIMEOUT 1 every 1000 ms. It is started only in the receipt
            // loop.
            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutBeleg.Elapsed -= OnTimedEventBeleg;
            TimeoutBeleg.Elapsed += OnTimedEventBeleg;
            TimeoutBeleg.AutoReset = true;
            // Enabled stays false here; the receipt loop starts and stops this timer around each
            // header wait.
            TimeoutBeleg.Enabled = false;
        }

        /// <summary>
        /// Each tick spends one unit of MAXSTATUSINFO and sends SENDINTERMEDIATE. Once the count is
        /// zero, the next tick sets ABORT and stops the timer. With TIMEOUT 5 and MAXSTATUSINFO 3,
        /// sends happen at 5, 10 and 15 seconds, and the abort comes at 20.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO--;
                // This Send runs on the timer's thread, while DoRefund may be using the same TCP
                // connection.
                TCP.Send(SENDINTERMEDIATE);
            }
            else
            {
                // ABORT stays set until the next DoRefund call resets it.
                ABORT = true;
                TimeoutTimer.Stop();
            }
        }

        /// <summary>
        /// This counts down the same MAXSTATUSINFO as OnTimedEvent, but only in the receipt loop,
        /// after OnTimedEvent's timer has stopped.
        /// </summary>
        private void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO--;
            }
            else
            {
                // Stopping here ends the ticks; the polling loop in DoRefund then sees ABORT and
                // sends ABORTBYTE.
                ABORT = true;
                TimeoutBeleg.Stop();
            }
        }
    }
}
