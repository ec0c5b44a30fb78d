/*
 * Sends a reversal request, built from a password and a receipt number, to a terminal over
 * TCPConnection and collects the answer in a Rueckgabe. DoReversal waits for an OK
 * acknowledgement. It then reads header-and-body messages, acknowledging intermediate ones, until
 * a status or failure message arrives. A status body is walked tag by tag for the result code,
 * merchant receipt number, card type and card name, and receipt lines are then read until a
 * completion or failure header. Two timers run on other threads: they count down the shared
 * MAXSTATUSINFO and set ABORT, which every wait loop polls to give up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace ZVT
{
    /// <summary>
    /// Keeps the connection, timeout settings, flags and result in fields shared with the timer
    /// handlers, so calls to DoReversal on one instance must not overlap.
    /// </summary>
    class Reversal
    {
        /// <summary>
        /// Guards the wait for the acknowledgement and the first messages. Each tick sends
        /// SENDINTERMEDIATE until MAXSTATUSINFO reaches zero, and the next tick sets ABORT.
        /// </summary>
        private System.Timers.Timer TimeoutTimer = new System.Timers.Timer();
        /// <summary>
        /// Guards each wait for a receipt-line header and is restarted for every line; its ticks
        /// count down MAXSTATUSINFO without sending anything.
        /// </summary>
        private System.Timers.Timer TimeoutBeleg = new System.Timers.Timer();

        /// <summary>
        /// Kept in a field because OnTimedEvent sends on the same connection from a timer thread.
        /// </summary>
        private TCPConnection TCP;

        /// <summary>
        /// One result object serves every call and is returned by reference. SetRueckgabe clears it
        /// at the start of DoReversal, so a result kept from an earlier call changes too.
        /// </summary>
        private Rueckgabe rueck = new Rueckgabe();

        /// <summary>
        /// Set once the terminal sends the completion header or a failure header during the receipt
        /// phase; it ends the receipt loop. Each DoReversal starts with it reset.
        /// </summary>
        private bool COMPLETION;

        /// <summary>
        /// Only the first two bytes of STATUSINFORMATION, FAILED and COMPLETIONBYTE are compared
        /// with incoming headers. OK is compared whole with SequenceEqual and is also the
        /// acknowledgement sent back. SENDINTERMEDIATE is sent only by OnTimedEvent, and ABORTBYTE
        /// only when a receipt wait ends by ABORT.
        /// </summary>
        private byte[] STATUSINFORMATION = new byte[] { 0x04, 0x0F };
        private byte[] SENDINTERMEDIATE = new byte[] { 0x84, 0x9C, 0x00 };
        private byte[] OK = new byte[] { 0x80, 0x00, 0x00 };
        private byte[] ABBRUCH = new byte[] { 0x84, 0xFF, 0x00 };
        private byte[] FAILED = new byte[] { 0x06, 0x1E };
        private byte[] COMPLETIONBYTE = new byte[] { 0x06, 0x0F };
        private byte[] ABORTBYTE = new byte[] { 0x06, 0xB6, 0x00 };

        /// <summary>
        /// Set only by the two timer handlers, on a timer thread, and polled by every receive loop
        /// on the caller's thread; DoReversal clears it at the start.
        /// </summary>
        private bool ABORT;

        /// <summary>
        /// Seconds per TimeoutTimer tick.
        /// </summary>
        private byte TIMEOUT;
        /// <summary>
        /// Ticks left before ABORT, shared by both handlers. DoReversal sets it from pMaxStatusInfo
        /// at the start and again before each receipt line.
        /// </summary>
        private byte MAXSTATUSINFO;

        /// <summary>
        /// Blocks the caller until the exchange ends. pPasswd needs at least three bytes and
        /// pReceiptNumber at least two, or an IndexOutOfRangeException is thrown before anything is
        /// sent. VORGANGSSTATUS is set true only by a status-message result code of 0; a later
        /// parse error, failure header, missing line or abort sets it false again. SENDESTATUS only
        /// reports the first send.
        /// </summary>
        public Rueckgabe DoReversal(TCPConnection pTcp, Converter pConvert, byte[] pPasswd, byte[] pReceiptNumber, byte pTimeout, byte pMaxStatusInfo, ErrorCodeList pErrorCodeList, string pPrintByEcr)
        {
            TCP = pTcp;
            TIMEOUT = pTimeout;
            MAXSTATUSINFO = pMaxStatusInfo;
            // Both flags are reset here because an earlier call on this instance may have left
            // them set. A stale ABORT would end the first wait after a single read.
            ABORT = false;
            COMPLETION = false;
            rueck.SetRueckgabe();

            // Two header bytes, then a length byte of 6 counting what follows: three password
            // bytes, then 0x87 with the two receipt-number bytes, the same tag the status parser
            // reads back below. Password 12 34 56 and receipt number 00 42 give 06 30 06 12 34 56
            // 87 00 42.
            byte[] apdu = new byte[] { 0x06, 0x30, 0x06, pPasswd[0], pPasswd[1], pPasswd[2], 0x87, pReceiptNumber[0], pReceiptNumber[1] };
            // SENDESTATUS keeps Send's result; the call goes on to wait for the acknowledgement
            // either way.
            rueck.SENDESTATUS = TCP.Send(apdu);

            // The timer starts only after the request has gone out. SetTimer must run first so the
            // interval and Elapsed handler are in place.
            SetTimer();
            TimeoutTimer.Start();

            byte[] received;
            do
            {
                // Receive(3) is retried while it returns null, and only ABORT ends the wait. With
                // TIMEOUT 5 and MAXSTATUSINFO 3, SENDINTERMEDIATE goes out at about 5, 10 and 15
                // seconds, and ABORT is set at about 20.
                received = TCP.Receive(3);
            } while (received == null && !ABORT);

            // The call fails on a null after ABORT, on any reply other than exactly OK, or when
            // ABORT was set even though data arrived. The timer is stopped here because a wrong
            // reply returns without a handler having stopped it.
            if (received == null || !received.SequenceEqual(OK) || ABORT)
            {
                TimeoutTimer.Stop();
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }

            // Body of the last message read, used after the loop by the status and failure
            // branches.
            byte[] second;
            do
            {
                // Each pass reads a 3-byte header whose third byte gives the body length, then the
                // body. TimeoutTimer keeps running across passes, so intermediate messages do not
                // restart its countdown. Because && short-circuits in the loop condition, OK is
                // sent only for an 04 FF header, and any other header ends the loop
                // unacknowledged.
                do
                {
                    received = TCP.Receive(3);
                } while (received == null && !ABORT);

                // No timer stop is needed on ABORT: only the handlers set it, and each stops its
                // own timer when it does.
                if (ABORT)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }

                // The body length is the header's third byte taken as is, so a body holds at most
                // 255 bytes.
                do
                {
                    second = TCP.Receive(received[2]);
                } while (second == null && !ABORT);

                if (ABORT)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // An intermediate status (04 FF), sent while the customer is busy at the terminal,
                // is acknowledged, and the next message is read in its place.
            } while (received[0] == 0x04 && received[1] == 0xFF && TCP.Send(OK));

            // From here on, waits are guarded by TimeoutBeleg instead.
            TimeoutTimer.Stop();

            // A status message has its body parsed and then moves on to the receipt phase. A
            // header matching neither this nor FAILED skips the parsing and goes straight to the
            // receipt loop.
            if (received[0] == STATUSINFORMATION[0] && received[1] == STATUSINFORMATION[1])
            {
                // Scratch values reused by every variable-length case; thirdByte is declared in
                // case 0x24 and reused by the later three-byte cases.
                int length = 0;
                string firstByte = "";
                string secondByte = "";

                try
                {
                // Each case reads the tag byte at i and moves i onto the last byte of that tag's
                // data, so the loop's own i++ lands on the next tag. Tag 0x04 at index 0 sets i to
                // 6, and the next tag is read at 7. A byte that matches no case is passed over as
                // a one-byte item.
                for (int i = 0; i < second.Count(); i++)
                {
                    // Start of the current tag, checked against i at the end of each pass.
                    int tagStart = i;
                    switch (second[i])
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
                            // Nested block: second[i + 1] is taken as its length, and the inner
                            // loop walks that many bytes after it with its own index z. Then i
                            // moves onto the block's last byte, so the whole block is skipped.
                            int anzZus = second[i + 1];
                            // z counts from 2 because second[i] is the block tag and second[i + 1]
                            // its length.
                            for (int z = 2; z < anzZus + 2; z++)
                            {
                                // The inner walk stores nothing. Its only effect is that a read
                                // past the end of second, or a malformed 0x22 length, throws and
                                // ends the parse as failed.
                                switch (second[i + z])
                                {
                                    case 0x01:
                                        z++;
                                        break;
                                    case 0x0b:
                                        z = z + 3;
                                        break;
                                    case 0x0c:
                                        z = z + 3;
                                        break;
                                    case 0x13:
                                        break;
                                    case 0x14:
                                        break;
                                    case 0x15:
                                        break;
                                    case 0x1F:
                                        switch (second[i + z + 2])
                                        {
                                            case 8:
                                                break;
                                            case 9:
                                                break;
                                            case 10:
                                                break;
                                            case 11:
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
                                        // Variable-length fields carry their length as bytes 0xF0
                                        // plus one decimal digit, joined as text. For example, F1
                                        // F2 gives "1" and "2", which makes 12, and z skips the 2
                                        // length bytes plus 12 data bytes. A byte below 0xF0 gives
                                        // a negative digit such as "-3", so int.Parse fails with
                                        // FormatException, which the catch below handles.
                                        length = int.Parse(second[i + z + 1].ToString()) - 0xF0;
                                        firstByte = length.ToString();
                                        length = int.Parse(second[i + z + 2].ToString()) - 0xF0;
                                        secondByte = length.ToString();
                                        length = int.Parse(firstByte + secondByte);
                                        // z then rests on the field's last byte, so the inner
                                        // loop's z++ reaches the next inner tag.
                                        z = z + length + 2;
                                        break;
                                    case 47:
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
                            // The block's length byte is a plain count, not the 0xF0 form. With
                            // tag 06 at index 10 and length 5, i becomes 16 and the next tag is
                            // read at 17, just after the five bytes.
                            i = i + anzZus + 1;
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
                            i++;
                            break;
                        // Two 0xF0-digit length bytes, as in the nested block: F0 F5 give 5, and i
                        // skips both length bytes and five data bytes. A byte above 0xF9
                        // contributes two characters, so FA F2 read as 102.
                        case 0x22:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0x23:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        // Three length bytes are joined the same way: F0 F1 F5 give "015", so 15,
                        // and i skips the three length bytes and 15 data bytes. Tags 0x2E, 0x3C,
                        // 0x60 and 0xAF use this form too.
                        case 0x24:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(second[i + 3].ToString()) - 0xF0;
                            string thirdByte = length.ToString();
                            length = int.Parse(firstByte + secondByte + thirdByte);
                            i = i + length + 3;
                            break;
                        // The result code: 0 is acknowledged with OK right away and marks success.
                        // Any other value is looked up in pErrorCodeList and marks failure,
                        // without an acknowledgement here.
                        case 0x27:
                            if (second[i + 1] == 0)
                            {
                                TCP.Send(OK);
                                rueck.VORGANGSSTATUS = true;
                                i++;
                            }
                            else
                            {
                                // The first matching description is used; with no match, the entry
                                // for 0x01 is taken. If the list has no 0x01 entry either, First
                                // throws InvalidOperationException, which the catch filter below
                                // does not take.
                                IEnumerable<string> errListe = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == second[i + 1]).Select(error => error.ErrorDescription);
                                if (errListe.Count() != 0)
                                    rueck.ERROR = (errListe.First());
                                else
                                    rueck.ERROR = (pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First());

                                rueck.VORGANGSSTATUS = false;
                                i++;
                            }
                            break;
                        // Fixed-width tags add their data size to i directly: 0x29 carries four
                        // bytes and 0x2A fifteen.
                        case 0x29:
                            i = i + 4;
                            break;
                        case 0x2A:
                            i = i + 15;
                            break;
                        case 0x2D:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0x2E:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(second[i + 3].ToString()) - 0xF0;
                            thirdByte = length.ToString();
                            length = int.Parse(firstByte + secondByte + thirdByte);
                            i = i + length + 3;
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
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(second[i + 3].ToString()) - 0xF0;
                            thirdByte = length.ToString();
                            length = int.Parse(firstByte + secondByte + thirdByte);
                            i = i + length + 3;
                            break;
                        case 0x3D:
                            i = i + 3;
                            break;
                        case 0x49:
                            i = i + 2;
                            break;
                        case 0x60:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(second[i + 3].ToString()) - 0xF0;
                            thirdByte = length.ToString();
                            length = int.Parse(firstByte + secondByte + thirdByte);
                            i = i + length + 3;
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
                        // The two bytes become hex text: 12 34 gives "12-34" from BitConverter and
                        // "1234" once the dashes are removed. i then rests on the second byte.
                        case 0x87:
                            byte[] merchantReceiptNumberByte = new byte[]
                                {
                                    second[i + 1],
                                    second[i + 2]
                                };
                            rueck.BELEGNUMMER_HAENDLER = BitConverter.ToString(merchantReceiptNumberByte).Replace("-", string.Empty);
                            i = i + 2;
                            break;
                        case 0x88:
                            i = i + 3;
                            break;
                        case 0x8A:
                            // 0xFF leaves CARDTYPE as it is. Any other value goes to CARDTYPE[1],
                            // and CARDTYPE[0] keeps the 0 set by SetRueckgabe.
                            if (second[i + 1] == 0xFF)
                            {
                                i++;
                            }
                            else
                            {
                                rueck.CARDTYPE[1] = second[i + 1];
                                i++;
                            }
                            break;
                        case 0x8B:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            // Card name field: length comes from the two 0xF0-digit bytes. length
                            // bytes are copied, starting after the second length byte, and
                            // converted to text.
                            byte[] cardNameBytes = new byte[length];

                            for (int x = 0; x < length; x++)
                            {
                                // A length that runs past the end of second throws
                                // IndexOutOfRangeException, caught below.
                                cardNameBytes[x] = second[i + x + 3];
                            }

                            // CARDNAME is overwritten if the tag appears again, so the last
                            // occurrence wins.
                            rueck.CARDNAME = pConvert.toText(cardNameBytes);
                            // With the tag at 0 and length 4, the name is at 3 to 6 and i becomes
                            // 6, so the next tag is read at 7.
                            i = i + length + 2;
                            break;
                        case 0x8C:
                            i++;
                            break;
                        case 0x9A:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xA0:
                            i++;
                            break;
                        case 0xA7:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xAA:
                            i = i + 3;
                            break;
                        case 0xAF:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(second[i + 3].ToString()) - 0xF0;
                            thirdByte = length.ToString();
                            length = int.Parse(firstByte + secondByte + thirdByte);
                            i = i + length + 3;
                            break;
                        case 0xBA:
                            i = i + 5;
                            break;
                        case 0xD0:
                            i++;
                            break;
                        case 0xD1:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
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
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE2:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE3:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE4:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE5:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE6:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE7:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xE8:
                            i++;
                            break;
                        case 0xE9:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xEA:
                            i++;
                            break;
                        case 0xEB:
                            i = i + 8;
                            break;
                        case 240:
                            i++;
                            break;
                        case 0xF1:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF2:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF3:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF4:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF5:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF6:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF7:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF8:
                            length = int.Parse(second[i + 1].ToString()) - 0xF0;
                            firstByte = length.ToString();
                            length = int.Parse(second[i + 2].ToString()) - 0xF0;
                            secondByte = length.ToString();
                            length = int.Parse(firstByte + secondByte);
                            i = i + length + 2;
                            break;
                        case 0xF9:
                            i++;
                            break;
                        case 250:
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

                    // A negative length can move i back. A first length byte below 0xF0 joined
                    // with a valid one, such as "-3" and "2", parses as -32. Landing before the
                    // tag could revisit the same bytes without end, so that case is turned into a
                    // FormatException for the catch below.
                    if (i < tagStart)
                        throw new FormatException();
                }
                }
                catch (Exception ex) when (ex is IndexOutOfRangeException || ex is FormatException || ex is OverflowException)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
            }
            else if (received[0] == FAILED[0] && received[1] == FAILED[1])
            {
                // The failure code is the body's first byte, or 0x01 for an empty body. second is
                // not null here, because the read loop leaves with null only on ABORT, which has
                // already returned.
                byte errorByte = second.Length > 0 ? second[0] : (byte)0x01;
                IEnumerable<string> errListe = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == errorByte).Select(error => error.ErrorDescription);
                if (errListe.Count() != 0)
                    rueck.ERROR = (errListe.First());
                else
                    rueck.ERROR = (pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First());

                rueck.VORGANGSSTATUS = false;
                // Marked complete although no receipt lines are read; the failure is acknowledged
                // and the call ends without the receipt loop.
                rueck.BELEGCOMPLETE = true;
                TCP.Send(OK);
                return rueck;
            }

            // Each pass waits for one header under TimeoutBeleg, and the loop ends only on a
            // completion or failure header.
            while (!COMPLETION)
            {
                // Reset for every line, so each line gets the full countdown, and Start after the
                // Stop below begins a fresh interval. With TIMEOUT 5 and MAXSTATUSINFO 3,
                // TimeoutBeleg ticks every 4 seconds, and ABORT is set about 16 seconds after the
                // wait began.
                MAXSTATUSINFO = pMaxStatusInfo;
                TimeoutBeleg.Start();

                do
                {
                    received = TCP.Receive(3);
                } while (received == null && !ABORT);

                // Stopped as soon as a header arrives, so the countdown does not run while the
                // line is handled.
                TimeoutBeleg.Stop();

                // received is null only together with ABORT, since the loop leaves on nothing
                // else. ABORTBYTE is then sent before the call fails.
                if (received == null || ABORT)
                {
                    TCP.Send(ABORTBYTE);
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }

                // No body is read after the completion header; the loop ends and the final OK
                // below is sent.
                if (received[0] == COMPLETIONBYTE[0] && received[1] == COMPLETIONBYTE[1])
                {
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                }
                else if (received[0] == FAILED[0] && received[1] == FAILED[1])
                {
                    // Read once without retry; a null or empty body falls back to error code 0x01.
                    second = TCP.Receive(received[2]);
                    byte errorByte = second != null && second.Length > 0 ? second[0] : (byte)0x01;
                    IEnumerable<string> errListe = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == errorByte).Select(error => error.ErrorDescription);
                    if (errListe.Count() != 0)
                        rueck.ERROR = (errListe.First());
                    else
                        rueck.ERROR = (pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First());

                    // Ends the receipt phase and turns a success from the status message into
                    // failure; the final OK below is still sent.
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                    rueck.VORGANGSSTATUS = false;
                }
                else
                {
                    // Any other header is treated as one receipt line. Each line is acknowledged
                    // before the next is awaited, and its text is appended in arrival order. A line
                    // that doesn't arrive ends the call as failed, as in the other operations.
                    second = TCP.Receive(received[2]);
                    if (second == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }
                    TCP.Send(OK);
                    rueck.Beleg.Add(pConvert.toText(second));
                }
            }

            // Acknowledges the completion or failure header; VORGANGSSTATUS keeps what the status
            // message and any failure set.
            TCP.Send(OK);
            return rueck;
        }

        /// <summary>
        /// Configures both timers. The Elapsed handlers are removed before they are added, so each
        /// runs once per tick. TimeoutBeleg's interval is (TIMEOUT-1) seconds, but at least one
        /// second. Only TimeoutTimer starts here; TimeoutBeleg starts in the receipt loop.
        /// </summary>
        private void SetTimer()
        {
            // A TIMEOUT of 0 gives an interval of 0, which System.Timers.Timer rejects with
            // ArgumentException; the exception leaves DoReversal after the request has been sent.
            TimeoutTimer.Interval = TIMEOUT * 1000;
            TimeoutTimer.Elapsed -= new ElapsedEventHandler(OnTimedEvent);
            TimeoutTimer.Elapsed += new ElapsedEventHandler(OnTimedEvent);
            // AutoReset keeps the timer ticking, so the countdown goes on until a handler stops
            // it.
            TimeoutTimer.AutoReset = true;
            TimeoutTimer.Enabled = true;
            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutBeleg.Elapsed -= new ElapsedEventHandler(OnTimedEventBeleg);
            TimeoutBeleg.Elapsed += new ElapsedEventHandler(OnTimedEventBeleg);
            TimeoutBeleg.AutoReset = true;
            TimeoutBeleg.Enabled = false;
        }

        /// <summary>
        /// Runs on a thread-pool thread every TIMEOUT seconds while TimeoutTimer is on. Each tick
        /// with MAXSTATUSINFO above 0 decrements it and sends SENDINTERMEDIATE from that thread,
        /// alongside the caller's receives. At 0 it sets ABORT and stops the timer, which the
        /// receive loops pick up. MAXSTATUSINFO 0 aborts on the first tick.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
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
        /// Same countdown as OnTimedEvent but without a request to the terminal. MAXSTATUSINFO is
        /// shared with that timer, which has stopped when this one runs.
        /// </summary>
        private void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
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
