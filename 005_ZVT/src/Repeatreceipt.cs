/*
 * Runs a Repeat Receipt exchange with a payment terminal over a TCPConnection and fills the
 * caller's Rueckgabe with the outcome. DoRepeatReceipt sends the command and waits for 80 00 00.
 * It then reads status messages until a 04 0F status or a 06 1E failure arrives, and walks the
 * status data as tags to pick out the result code, the 0x87 value, the card type and the card
 * name. After that it collects 06 D1 text lines until 06 0F or 06 1E ends the exchange. Two
 * System.Timers.Timer instances share the MAXSTATUSINFO counter and the ABORT flag with the main
 * thread. Their handlers count down on each tick and set ABORT, which the polling receive loops
 * check before they give up with 06 B6 00.
 */
using System;
using System.Linq;
using System.Threading;
using System.Timers;

namespace ZVT
{
    /// <summary>
    /// Keeps per-call state in fields rather than locals because the timer handlers, which run on
    /// timer threads, read and change them while DoRepeatReceipt is polling. The fields are
    /// overwritten at the start of each call, so one instance serves one exchange at a time.
    /// </summary>
    class RepeatReceipt
    {
        /// <summary>
        /// Counts down MAXSTATUSINFO while the code waits for the first reply and for status
        /// messages. Each tick sends 84 9C 00 until the count is used up, and then sets ABORT.
        /// </summary>
        private System.Timers.Timer TimeoutTimer = new System.Timers.Timer();
        /// <summary>
        /// Counts down MAXSTATUSINFO only while a receipt line header is awaited. It sends nothing
        /// and only sets ABORT once the count reaches zero.
        /// </summary>
        private System.Timers.Timer TimeoutBeleg = new System.Timers.Timer();

        /// <summary>
        /// Shared with OnTimedEvent, which sends on it from the timer thread while the main thread
        /// is receiving.
        /// </summary>
        private TCPConnection TCP;
        /// <summary>
        /// The caller's result object. Every outcome is written into it, and the same object is
        /// returned.
        /// </summary>
        private Rueckgabe rueck;

        /// <summary>
        /// Remaining ticks before ABORT. Both timer handlers decrement it, and it is reset from
        /// pMaxStatusInfo at the start of each receipt line.
        /// </summary>
        private byte MAXSTATUSINFO;
        /// <summary>
        /// Timeout in seconds. SetTimer turns it into the tick interval of both timers.
        /// </summary>
        private byte TIMEOUT;
        /// <summary>
        /// Set when 06 0F or a 06 1E failure arrives in the line loop, which is what ends that
        /// loop.
        /// </summary>
        bool COMPLETION;
        /// <summary>
        /// Set to true only by the timer handlers and cleared at the start of each call. Each
        /// do-while receive loop checks it, so a silent terminal does not keep the method polling
        /// forever.
        /// </summary>
        bool ABORT;

        /// <summary>
        /// Sent as the acknowledgement after each accepted message, and expected as the terminal's
        /// first reply to the command.
        /// </summary>
        byte[] OK = new byte[] { 0x80, 0x00, 0x00 };
        /// <summary>
        /// Only the first two bytes of each three-byte header are compared against these two-byte
        /// patterns. The third header byte is the length of the data that follows.
        /// </summary>
        byte[] COMPLETIONBYTE = new byte[] { 0x06, 0x0F };
        byte[] STATUSINFORMATION = new byte[] { 0x04, 0x0F };
        /// <summary>
        /// Sent to the terminal whenever the exchange is given up, after a timeout or a missing
        /// reply.
        /// </summary>
        byte[] ABORTBYTE = new byte[] { 0x06, 0xB6, 0x00 };
        byte[] TRANSACTIONFAILED = new byte[] { 0x06, 0x1E };
        byte[] BELEGBYTE = new byte[] { 0x06, 0xD1 };
        /// <summary>
        /// Sent by OnTimedEvent on each tick while the count lasts.
        /// </summary>
        byte[] SENDINTERMEDIATE = new byte[] { 0x84, 0x9C, 0x00};
        /// <summary>
        /// Fills pRueck and returns it, reporting failure through VORGANGSSTATUS false. It returns
        /// early at each abort or failure point, while the normal end sends one final OK after the
        /// receipt lines. pTerminalPassword must hold at least three bytes. pErrorCodeList must
        /// contain an entry for error byte 0x01, because unknown error codes fall back to it
        /// through First().
        /// </summary>
        public Rueckgabe DoRepeatReceipt(TCPConnection pTcp, Converter pConvert, ErrorCodeList pErrorCodeList, byte[] pTerminalPassword, byte pMaxStatusInfo, byte pTimeout, Rueckgabe pRueck, string pPrintByEcr)
        {
            // ABORT and COMPLETION must be cleared before the timer starts. A leftover ABORT from
            // an earlier call would end the first receive loop at once.
            TCP = pTcp;
            MAXSTATUSINFO = pMaxStatusInfo;
            TIMEOUT = pTimeout;
            COMPLETION = false;
            ABORT = false;
            // SetTimer writes rueck.VORGANGSSTATUS, so rueck is assigned before that call. The
            // command built next is 06 20 with length 05, which counts the three password bytes
            // plus the two bytes 03 01.
            rueck = pRueck;
            //Erstellt den Befehl für Repeat Receipt
            byte[] REPEATRECEIPT07 = new byte[] { 0x06, 0x20, 0x05, pTerminalPassword[0], pTerminalPassword[1], pTerminalPassword[2], 0x03, 0x01 };
            //Setzt den Wert der Timer, aktiviert den Timer und setzt auf true, falls Timeout ausgelöst wird 
            SetTimer();
            //Starten des Timers für TimeoutTimer
            TimeoutTimer.Start();
            //Senden des Requests
            rueck.SENDESTATUS = TCP.Send(REPEATRECEIPT07);
            //Empfängt den Ersten Antwortstring, ob Transaction ok oder nicht
            byte[] STATUSBYTE;

            // Receive returns null when nothing has arrived, so this loop polls until three bytes
            // come in or a timer tick sets ABORT.
            do
            {
                STATUSBYTE = TCP.Receive(3);
            } while (STATUSBYTE == null && ABORT == false);
            // A reply other than 80 00 00, or an abort, goes to the final else branch, which sends
            // 06 B6 00 and reports failure.
            if (STATUSBYTE != null && STATUSBYTE.SequenceEqual(OK) && ABORT != true)
            {
                // STATUSINFO is a three-byte header whose third byte gives the length of
                // INFOBYTES, the data that follows it.
                byte[] STATUSINFO;
                byte[] INFOBYTES;
                // Repeats the header-and-data reads while the terminal keeps reporting the
                // intermediate status.
                do
                {
                    //Empfängt den zweiten Antwortstring ob status Information (Beleg) oder error (No transaction)
                    do
                    {
                        STATUSINFO = TCP.Receive(3);
                    } while (STATUSINFO == null && ABORT == false);
                    // An abort while waiting for the header sends 06 B6 00 and returns without
                    // stopping TimeoutTimer here. OnTimedEvent stops the timer itself when it sets
                    // ABORT.
                    if (ABORT == true)
                    {
                        TCP.Send(ABORTBYTE);
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }

                    // Reads exactly STATUSINFO[2] bytes of data for that header. The data must be
                    // consumed before the next header can be read from the stream.
                    do
                    {
                        INFOBYTES = TCP.Receive(STATUSINFO[2]);
                    } while (INFOBYTES == null && ABORT == false);
                    if (ABORT == true)
                    {
                        TCP.Send(ABORTBYTE);
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }
                    // An intermediate status (04 FF), sent while the customer is busy at the
                    // terminal, is acknowledged, and the next message is read in its place.
                } while (STATUSINFO[0] == 0x04 && STATUSINFO[1] == 0xFF && TCP.Send(OK));
                //Timer stoppen
                TimeoutTimer.Stop();

                // Only 04 0F status data is walked for tags, and a 06 1E header takes the branch
                // below. Any other header, such as a 04 FF whose OK could not be sent, matches
                // neither, and the code goes straight on to the line loop.
                if (STATUSINFO[0] == STATUSINFORMATION[0] && STATUSINFO[1] == STATUSINFORMATION[1])
                {
                    // Walks the status data as tag-value pairs. Each case moves i onto the last
                    // byte of the value by its fixed or encoded length, and the for loop's i++
                    // steps onto the next tag. Tags that are not listed move only one byte. If a
                    // skip is wrong, every later tag is misread.
                    for (int i = 0; i < INFOBYTES.Count(); i++)
                    {
                        // Reset for each tag. It holds the decoded length of a variable-length
                        // value.
                        int Feldlaenge = 0;
                        switch (INFOBYTES[i])
                        {
                            // Fixed-size tags move i by the byte count of their value. For 0x01
                            // with one value byte, i += 1 puts i on that byte, and the loop's i++
                            // reads the next tag two bytes after the tag.
                            case 0x01:
                                i += 1;
                                break;
                            case 0x02:
                                i += 1;
                                break;
                            case 0x03:
                                i += 1;
                                break;
                            // 0x04 carries six value bytes. With the tag at index 10, i becomes 16
                            // and the next tag is read at 17.
                            case 0x04:
                                i += 6;
                                break;
                            case 0x05:
                                i += 1;
                                break;
                            case 0x06:
                                // Treats the byte after 0x06 as the length of the block. The inner
                                // loop walks the rep bytes after it with its own index j; then i
                                // moves onto the block's last byte, so the whole block is skipped.
                                int rep = i + 1 < INFOBYTES.Length ? INFOBYTES[i + 1] : 0;
                                // The inner switch changes only j and Feldlaenge and writes
                                // nothing to rueck, so the final step of i depends on rep alone. j
                                // starts at 2 because i+1 holds rep.
                                for (int j = 2; j < rep + 2 && i + j < INFOBYTES.Length; j++)
                                {
                                    switch (INFOBYTES[i + j])
                                    {
                                        case 0x01:
                                            j += 1;
                                            break;
                                        case 0x0B:
                                            j += 3;
                                            break;
                                        case 0x0C:
                                            j += 3;
                                            break;
                                        case 0x13:
                                            break;
                                        case 0x14:
                                            break;
                                        case 0x15:
                                            break;
                                        case 0x1F:
                                            // Switches on the byte two past a 1F tag, but no case
                                            // moves j. A 1F tag therefore advances the inner walk
                                            // by one byte, like the other listed tags.
                                            switch (i + j + 2 < INFOBYTES.Length ? INFOBYTES[i + j + 2] : 0)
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
                                            }
                                            break;
                                        case 0x20:
                                            break;
                                        case 0x21:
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
                                        case 0x22:
                                            // Same two-digit length read as for the outer 0x22
                                            // tag. A bad length ends the inner loop by pushing j
                                            // past the end of the block.
                                            Feldlaenge = ReadFieldLength(INFOBYTES, i + j + 1, 2);
                                            if (Feldlaenge < 0)
                                            {
                                                j = rep + 2;
                                                break;
                                            }
                                            j += Feldlaenge + 2;
                                            break;
                                    }
                                }
                                // For example, 06 03 a b c with the 06 at index 0 gives rep 3. i
                                // becomes 4, the c, and the next tag is read at 5.
                                i += rep + 1;
                                break;
                            case 0x0B:
                                i += 3;
                                break;
                            case 0x0C:
                                i += 3;
                                break;
                            case 0x0D:
                                i += 2;
                                break;
                            case 0x0E:
                                i += 2;
                                break;
                            case 0x17:
                                i += 2;
                                break;
                            case 0x19:
                                i += 1;
                                break;
                            // Two length bytes in F-digit form follow the tag. For 22 F0 F5 plus
                            // five bytes at i=0, Feldlaenge is 5 and i becomes 7, the last value
                            // byte. A negative length, meaning too few bytes or a byte below F0,
                            // sets i to the end, which stops the walk. The other two-digit tags
                            // repeat this pattern.
                            case 0x22:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0x23:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            // Three length bytes follow the tag. For 24 F0 F1 F2 plus twelve bytes
                            // at i=0, Feldlaenge is 12 and i becomes 15, the last value byte. Tags
                            // 0x2E, 0x3C, 0x60 and 0xAF use the same three-digit form.
                            case 0x24:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 3);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 3;
                                break;
                            // The result byte must exist. A 0x27 at the very end of the data stops
                            // the walk and leaves VORGANGSSTATUS false, as SetTimer set it.
                            case 0x27:
                                if (i + 1 >= INFOBYTES.Length)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                // 0x00 is the success code, and the operation is marked successful.
                                // The terminal gets OK once, after the scan.
                                if (INFOBYTES[i + 1] == 0x00)
                                {
                                    rueck.VORGANGSSTATUS = true;
                                    i += 1;
                                }
                                else
                                {
                                    // Looks up the result byte among the ErrorCode entries by
                                    // ErrorByte and keeps the description of the first match.
                                    var test = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == INFOBYTES[i + 1]).Select(error => error.ErrorDescription);
                                    if (test.Count() != 0)
                                    {
                                        rueck.ERROR = test.First();
                                    }
                                    else
                                    {
                                        // An unknown code falls back to the description stored for
                                        // 0x01. First() throws InvalidOperationException if the
                                        // list has no such entry.
                                        rueck.ERROR = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                                    }
                                    rueck.VORGANGSSTATUS = false;
                                    i += 1;
                                }
                                break;
                            case 0x29:
                                i += 4;
                                break;
                            case 0x2A:
                                i += 15;
                                break;
                            case 0x2D:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0x2E:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 3);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 3;
                                break;
                            case 0x37:
                                i += 3;
                                break;
                            case 0x3A:
                                i += 2;
                                break;
                            case 0x3B:
                                i += 8;
                                break;
                            case 0x3C:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 3);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 3;
                                break;
                            case 0x3D:
                                i += 3;
                                break;
                            case 0x49:
                                i += 2;
                                break;
                            case 0x60:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 3);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 3;
                                break;
                            case 0x70:
                                i += 4;
                                break;
                            case 0x71:
                                i += 4;
                                break;
                            case 0x72:
                                i += 1;
                                break;
                            case 0x73:
                                i += 1;
                                break;
                            case 0x74:
                                i += 1;
                                break;
                            case 0x75:
                                i += 1;
                                break;
                            case 0x87:
                                if (i + 2 >= INFOBYTES.Length)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                // Stores the two value bytes as their hex digits without
                                // separators, so 00 42 becomes the string 0042.
                                rueck.BELEGNUMMER_HAENDLER = BitConverter.ToString(new byte[] { INFOBYTES[i + 1], INFOBYTES[i + 2] }).Replace("-", string.Empty);
                                i += 2;
                                break;
                            case 0x88:
                                i += 3;
                                break;
                            case 0x8A:
                                if (i + 1 >= INFOBYTES.Length)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                // 0xFF leaves CARDTYPE untouched. Any other value is written into
                                // index 1 of rueck.CARDTYPE, so that array must have at least two
                                // slots.
                                if (INFOBYTES[i + 1] == 0xFF)
                                {
                                    i += 1;
                                }
                                else
                                {
                                    rueck.CARDTYPE[1] = INFOBYTES[i + 1];
                                    i += 1;
                                }
                                break;
                            case 0x8B:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                // The check uses >=, so the copy below, which takes Feldlaenge
                                // bytes starting at i+3, stays inside the array.
                                if (Feldlaenge < 0 || i + Feldlaenge + 2 >= INFOBYTES.Length)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                // Copies the Feldlaenge bytes after the two length digits. For
                                // example, length 4 copies 4 bytes from i+3 to i+6.
                                byte[] CardnameByte = new byte[Feldlaenge];
                                for (int j = 0; j < Feldlaenge; j++)
                                {
                                    CardnameByte[j] = INFOBYTES[i + j + 3];
                                }
                                // pConvert.toText turns the copied bytes into the card name. Then
                                // i moves onto the name's last byte, so for length 4 at i=0 it
                                // becomes 6.
                                rueck.CARDNAME = pConvert.toText(CardnameByte);
                                i += Feldlaenge + 2;
                                break;
                            case 0x8C:
                                i += 1;
                                break;
                            case 0x9A:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xA0:
                                i += 1;
                                break;
                            case 0xA7:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xAA:
                                i += 3;
                                break;
                            case 0xAF:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 3);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 3;
                                break;
                            case 0xBA:
                                i += 5;
                                break;
                            case 0xD0:
                                i += 1;
                                break;
                            case 0xD1:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xD2:
                                i += 1;
                                break;
                            case 0xD3:
                                i += 1;
                                break;
                            case 0xE0:
                                i += 1;
                                break;
                            case 0xE1:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE2:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE3:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE4:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE5:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE6:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE7:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xE8:
                                i += 1;
                                break;
                            case 0xE9:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xEA:
                                i += 1;
                                break;
                            case 0xEB:
                                i += 8;
                                break;
                            case 0xF0:
                                i += 1;
                                break;
                            case 0xF1:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF2:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF3:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF4:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF5:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF6:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF7:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF8:
                                Feldlaenge = ReadFieldLength(INFOBYTES, i + 1, 2);
                                if (Feldlaenge < 0)
                                {
                                    i = INFOBYTES.Length;
                                    break;
                                }
                                i += Feldlaenge + 2;
                                break;
                            case 0xF9:
                                i += 1;
                                break;
                            case 0xFA:
                                i += 1;
                                break;
                            case 0xFB:
                                i += 1;
                                break;
                            case 0xFC:
                                i += 1;
                                break;
                            case 0xFD:
                                i += 1;
                                break;
                        }
                    }
                    // Sent only after the whole tag walk, so rueck already holds everything the
                    // status data carried before the terminal goes on to send receipt lines.
                    TCP.Send(OK);
                }
                else if (STATUSINFO[0] == TRANSACTIONFAILED[0] && STATUSINFO[1] == TRANSACTIONFAILED[1])
                {
                    // The first data byte is the error code. Empty data matches no entry because
                    // of the Length check, so it falls back to the 0x01 description.
                    var errors = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => INFOBYTES.Length > 0 && error.ErrorByte == INFOBYTES[0]).Select(error => error.ErrorDescription);
                    if (errors.Count() != 0)
                    {
                        rueck.ERROR = errors.First();
                    }
                    else
                    {
                        rueck.ERROR = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                    }

                    // A failure here ends the call at once. BELEGCOMPLETE is set true and
                    // VORGANGSSTATUS false, the failure is acknowledged, and no receipt lines are
                    // read.
                    rueck.BELEGCOMPLETE = true;
                    rueck.VORGANGSSTATUS = false;
                    TCP.Send(OK);
                    return rueck;
                }

                // Each pass reads one three-byte header and then, for most header types, the data
                // it announces. The loop ends through COMPLETION or an early return.
                while (COMPLETION == false)
                {
                    // The tick budget is restored for every line, so MAXSTATUSINFO limits the wait
                    // for each line rather than for the whole receipt.
                    MAXSTATUSINFO = pMaxStatusInfo;
                    TimeoutBeleg.Start();
                    byte[] BELEGBYTES;
                    do
                    {
                        BELEGBYTES = TCP.Receive(3);
                    } while (BELEGBYTES == null && ABORT == false);
                    // Stopped right after the header arrives, so time spent reading data or
                    // sending OK is not counted against the budget.
                    TimeoutBeleg.Stop();

                    // The polling loop above ends only on data or ABORT, so a null header here
                    // means a timeout, and the terminal gets 06 B6 00.
                    if (BELEGBYTES == null || ABORT == true)
                    {
                        TCP.Send(ABORTBYTE);
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }
                    // 06 0F ends the loop and marks the receipt complete. The OK sent after the
                    // loop is its acknowledgement.
                    if (BELEGBYTES[0] == COMPLETIONBYTE[0] && BELEGBYTES[1] == COMPLETIONBYTE[1])
                    {
                        COMPLETION = true;
                        rueck.BELEGCOMPLETE = true;
                    }
                    else if (BELEGBYTES[0] == TRANSACTIONFAILED[0] && BELEGBYTES[1] == TRANSACTIONFAILED[1])
                    {
                        // This read and the one for receipt data are tried once, not polled. A
                        // null here gives up with 06 B6 00.
                        byte[] FAILEDBYTES = TCP.Receive(BELEGBYTES[2]);
                        if (FAILEDBYTES == null)
                        {
                            TCP.Send(ABORTBYTE);
                            rueck.VORGANGSSTATUS = false;
                            return rueck;
                        }
                        // Same lookup as before, with the first data byte as the error code and
                        // the 0x01 description as the fallback. Setting COMPLETION ends the loop,
                        // so this failure is also acknowledged by the closing OK.
                        var errors = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => FAILEDBYTES.Length > 0 && error.ErrorByte == FAILEDBYTES[0]).Select(error => error.ErrorDescription);
                        if (errors.Count() != 0)
                        {
                            rueck.ERROR = errors.First();
                        }
                        else
                        {
                            rueck.ERROR = pErrorCodeList.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                        }
                        rueck.VORGANGSSTATUS = false;
                        COMPLETION = true;
                    }
                    else
                    {
                        // Data under any other header is read by its length byte. A null read
                        // returns with BELEGCOMPLETE false and sends nothing more to the terminal.
                        byte[] BELEGDATA = TCP.Receive(BELEGBYTES[2]);
                        if (BELEGDATA == null)
                        {
                            rueck.BELEGCOMPLETE = false;
                            return rueck;
                        }
                        // Only 06 D1 headers are acknowledged and stored. Data under other headers
                        // is read and dropped without an OK, and the loop waits for the next
                        // header.
                        if (BELEGBYTES[0] == BELEGBYTE[0] && BELEGBYTES[1] == BELEGBYTE[1])
                        {
                            TCP.Send(OK);
                            // Each 06 D1 message adds one converted text line to rueck.Beleg, in
                            // the order received.
                            rueck.Beleg.Add(pConvert.toText(BELEGDATA));
                        }
                    }
                }
            }
            else
            {
                // Stops the first timer, because this branch is also reached with a reply other
                // than 80 00 00 while the timer is still running.
                TimeoutTimer.Stop();
                TCP.Send(ABORTBYTE);
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }

            //Abschlusssenden
            TCP.Send(OK);
            // Reached only after the line loop ends through COMPLETION, that is after 06 0F or a
            // 06 1E inside the loop. The OK just above acknowledges that last message.
            return rueck;
        }
        /// <summary>
        /// Reads a length written as digits bytes in F0..FF form. It returns -1 when fewer than
        /// digits bytes remain from index, or when a byte is below F0. Each byte adds the text of
        /// its value minus F0, and the joined text is parsed as decimal: F0 F4 gives "04", which is
        /// 4, and F1 F2 gives 12.
        /// </summary>
        private static int ReadFieldLength(byte[] data, int index, int digits)
        {
            if (index + digits > data.Length)
            {
                return -1;
            }
            string text = "";
            for (int k = 0; k < digits; k++)
            {
                // A byte below F0 is not a valid digit here, so the whole length is rejected
                // rather than partly read.
                if (data[index + k] < 0xF0)
                {
                    return -1;
                }
                text += (((int)data[index + k]) - 0xF0).ToString();
            }
            // Int32.Parse accepts leading zeros, so F0 F0 gives 0, and the caller then skips only
            // the length bytes.
            return Int32.Parse(text);
        }
        /// <summary>
        /// Configures both timers from TIMEOUT. It also resets COMPLETION and the result flag, so
        /// it runs once at the start of each exchange.
        /// </summary>
        private void SetTimer()
        {
            // The interval is one second shorter than TIMEOUT, but at least one second. For
            // example, TIMEOUT 10 gives 9000 ms, and TIMEOUT 0 or 1 gives 1000 ms.
            TimeoutTimer.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            // The handlers are removed before they are added with +=, so calling this method
            // again on the same instance still runs each handler once per tick.
            TimeoutTimer.Elapsed -= OnTimedEvent;
            TimeoutTimer.Elapsed += OnTimedEvent;
            TimeoutTimer.AutoReset = true;
            // Setting Enabled to true already starts TimeoutTimer, so its first tick comes one
            // interval after this call.
            TimeoutTimer.Enabled = true;

            // The receipt timer starts only in the line loop, after TimeoutTimer has stopped, so
            // the two never count down MAXSTATUSINFO together.
            TimeoutBeleg.Interval = Math.Max(TIMEOUT - 1, 1) * 1000;
            TimeoutBeleg.Elapsed -= OnTimedEventBeleg;
            TimeoutBeleg.Elapsed += OnTimedEventBeleg;
            TimeoutBeleg.AutoReset = true;
            // TimeoutBeleg is only configured here and stays off until the line loop starts it.
            TimeoutBeleg.Enabled = false;
            COMPLETION = false;
            // VORGANGSSTATUS starts false. Only a 0x27 tag with result 00 in the status data sets
            // it true, so every other path reports failure.
            rueck.VORGANGSSTATUS = false;
        }

        /// <summary>
        /// Runs on a timer thread each interval while TimeoutTimer is on. With pMaxStatusInfo 2 and
        /// TIMEOUT 10, it sends 84 9C 00 at 9 s and 18 s, and the tick at 27 s sets ABORT. The wait
        /// therefore lasts one interval more than the count.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO -= 1;
                TCP.Send(SENDINTERMEDIATE);
            }
            else
            {
                // Stopping here keeps the timer from ticking on after the abort, since AutoReset
                // is true.
                ABORT = true;
                TimeoutTimer.Stop();
            }
        }
        /// <summary>
        /// Same countdown as OnTimedEvent for the wait on a receipt line header, but it sends
        /// nothing. With a count of 2, the third tick within one wait sets ABORT.
        /// </summary>
        private void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0)
            {
                MAXSTATUSINFO -= 1;
            }
            else
            {
                ABORT = true;
                TimeoutBeleg.Stop();
            }
        }
    }
}
