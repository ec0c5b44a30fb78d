/*
 * Runs one end-of-day exchange over a TCPConnection and gathers the outcome in a Rueckgabe.
 * DoEndOfDay sends the command with a three-byte password and waits for an exact OK reply. It then
 * reads messages until one is not an intermediate status, walks that status block tag by tag to
 * pick out the result, receipt number and card data, and collects receipt lines until a completion
 * or failure header arrives. Two System.Timers.Timer instances run beside the blocking receive
 * loops: each tick spends one unit of the shared MAXSTATUSINFO budget, and once it is spent a tick
 * sets ABORT, which every receive loop polls to give up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Timers;
namespace ZVT
{
    /// <summary>
    /// All run state sits in these fields and is reset at the start of DoEndOfDay, so runs on one
    /// instance must follow each other rather than overlap.
    /// </summary>
    class EndOfDay
    {
        /// <summary>
        /// Guards the waits up to the end of the status exchange; while budget remains, each of its
        /// ticks sends SENDINTERMEDIATE.
        /// </summary>
        Timer TimeoutTimer = new Timer();
        /// <summary>
        /// Guards each wait for a receipt-line header; it runs only between the Start and Stop
        /// calls inside the receipt loop.
        /// </summary>
        Timer TimeoutBeleg = new Timer();
        /// <summary>
        /// Every call on this instance returns this same object, after SetRueckgabe has been called
        /// on it at the start of the run.
        /// </summary>
        Rueckgabe rueck = new Rueckgabe();
        TCPConnection TCP;
        Converter CONVERT;
        /// <summary>
        /// Seconds per timer tick; SetTimer turns it into milliseconds, with at least one second
        /// for TimeoutBeleg.
        /// </summary>
        byte TIMEOUT;
        /// <summary>
        /// Ticks left before ABORT is set; loaded from pMaxStatusInfo at the start and again before
        /// each receipt line, and counted down by whichever timer is running.
        /// </summary>
        byte MAXSTATUSINFO;
        /// <summary>
        /// Reset at the start of every run and set when the receipt loop ends.
        /// </summary>
        bool COMPLETION;
        /// <summary>
        /// Set only by the timer callbacks, which run on thread-pool threads, and polled by every
        /// receive loop as its way out.
        /// </summary>
        bool ABORT;

        /// <summary>
        /// Sent to acknowledge each received message, and compared in full against the first
        /// three-byte reply.
        /// </summary>
        byte[] OK = { 0x80, 0x00, 0x00 };
        /// <summary>
        /// Sent on each TimeoutTimer tick while MAXSTATUSINFO is above zero.
        /// </summary>
        byte[] SENDINTERMEDIATE = { 0x84, 0x9C, 0x00 };
        /// <summary>
        /// Only two bytes, because headers are matched on their first two bytes; the third header
        /// byte carries the data length.
        /// </summary>
        byte[] STATUSINFORMATION = { 0x04, 0x0F };
        byte[] ABBRUCH = { 0x84, 0xFF, 0x00 };
        /// <summary>
        /// FAILED and COMPLETIONBYTE are matched the same way, on the first two header bytes only.
        /// </summary>
        byte[] FAILED = { 0x06, 0x1E };
        byte[] COMPLETIONBYTE = { 0x06, 0x0F };
        /// <summary>
        /// Sent when a wait for a header ends with ABORT or with no reply.
        /// </summary>
        byte[] ABORTBYTE = { 0x06, 0xB6, 0x00 };

        /// <summary>
        /// Blocks until the run ends. pPasswort needs at least three bytes. pErrorCodeListe needs
        /// an entry with ErrorByte 0x01 whenever an unlisted error byte arrives, because the
        /// fallback lookups call First on it. VORGANGSSTATUS is set to true only by a zero result
        /// byte in the status block and to false on any abort or error. BELEGCOMPLETE becomes true
        /// once a completion or failure header is seen.
        /// </summary>
        public Rueckgabe DoEndOfDay(TCPConnection pTcp, Converter pConvert, ErrorCodeList pErrorCodeListe, byte[] pPasswort, byte pTimeout, byte pMaxStatusInfo, string pPrintByEcr)
        {
            rueck.SetRueckgabe();
            TCP = pTcp;
            CONVERT = pConvert;

            // TIMEOUT must be stored before SetTimer, which reads it. A pTimeout of zero gives
            // TimeoutTimer an interval of zero, which System.Timers.Timer rejects with an
            // ArgumentException.
            TIMEOUT = pTimeout;
            MAXSTATUSINFO = pMaxStatusInfo;
            ABORT = false;
            COMPLETION = false;

            // SetTimer removes its Elapsed handlers before adding them, so calling DoEndOfDay twice
            // on one instance still runs each callback once per tick.
            SetTimer();

            //command
            byte[] sendByte = new byte[] { 0x06, 0x50, 0x03, pPasswort[0], pPasswort[1], pPasswort[2] };
            // TimeoutTimer keeps ticking until the Stop after the status read loop, or until a
            // tick sets ABORT and stops it.
            TimeoutTimer.Start();
            // The send result is only stored in SENDESTATUS; the run waits for a reply whatever it
            // is.
            rueck.SENDESTATUS = TCP.Send(sendByte);
            //response apdu
            byte[] last;
            // Retries Receive until a three-byte header arrives or a timer tick sets ABORT; the
            // loop itself adds no delay between attempts.
            do
            {
                last = TCP.Receive(3);
            } while (last == null && !ABORT);

            // Anything other than exactly the three OK bytes ends the run: ABORTBYTE is sent and
            // VORGANGSSTATUS is false.
            if (last == null || !OK.SequenceEqual(last) || ABORT == true)
            {
                TimeoutTimer.Stop();
                TCP.Send(ABORTBYTE);
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }
            byte[] response;
            // TimeoutTimer still runs through these waits, so SENDINTERMEDIATE keeps going out on
            // each tick until a non-intermediate message is read.
            do
            {
                do
                {
                    last = TCP.Receive(3);
                } while (last == null && !ABORT);
                // When ABORT is set here, OnTimedEvent has already stopped TimeoutTimer; the run
                // returns without sending ABORTBYTE.
                if (ABORT == true)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                do
                {
                    // The third header byte is the byte count to read, so at most 255 bytes are
                    // requested; for example, a header 04 0F 20 asks for 32 bytes.
                    response = TCP.Receive(last[2]);
                } while (response == null && !ABORT);
                if (ABORT == true)
                {
                    // Same exit as above, here while waiting for the data bytes that follow a
                    // header.
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // An intermediate status (04 FF) is acknowledged, and the next message is read in
                // its place.
            } while (last[0] == 0x04 && last[1] == 0xFF && TCP.Send(OK));
            // Stopped whichever header ended the loop, so the status walk and the failure branch
            // run without timer ticks.
            TimeoutTimer.Stop();

            // Walks the status block tag by tag; each case moves i onto the last byte of its value,
            // and the for loop's i++ steps onto the next tag.
            if (last[0] == STATUSINFORMATION[0] && last[1] == STATUSINFORMATION[1])
            {
                int i;
                // Variable lengths come in two or three bytes: the code subtracts 240 from each,
                // writes each result as a decimal string, joins the strings and parses the whole.
                // For example, bytes F1 F2 give 241-240=1 and 242-240=2, so the strings "1" and
                // "2" join to "12" and number is 12.
                int number = 0;
                string hilfszahl = "";
                string hilfszahl1 = "";
                string hilfszahl2 = "";

                for (i = 0; i < response.Count(); i++)
                {
                    // Remembers where this tag began, for the backwards check after the switch.
                    int start = i;
                    // Reading past the end of response throws here, as does a joined length string
                    // that does not parse or overflows int.
                    try
                    {
                    // A tag with no case leaves i unchanged, so the loop's i++ treats it as a
                    // single byte. Fixed-length cases add the value's byte count to i; for
                    // example, 0x04 skips six value bytes.
                    switch (response[i])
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
                        // The nested tags are walked with their own index j, from the first one
                        // after the length byte; then i moves onto the container's last byte, so
                        // the whole container is skipped.
                        case 0x06: //Zusatzdaten
                            // Unlike the other variable fields, this container's length is the
                            // single byte after the tag, taken as its plain value. For example,
                            // tlv = 5 walks the nested bytes at i+2 to i+6, and i then becomes
                            // i+6.
                            int tlv = response[i + 1];
                            for (int j = 2; j < tlv + 2; j++)
                            {
                                switch (response[i + j])
                                {
                                    case 0x01:
                                        j++;
                                        break;
                                    case 0x0B:
                                        j = j + 3;
                                        break;
                                    case 0x0C:
                                        j = j + 3;
                                        break;
                                    case 0x22:
                                        // Same two-byte length as the outer 0x22 case, measured
                                        // from the nested tag at i+j, so j lands on the value's
                                        // last byte. Nothing in this container is stored; its
                                        // values are only skipped.
                                        hilfszahl = (int.Parse(response[i + j + 1].ToString()) - 240).ToString();
                                        hilfszahl1 = (int.Parse(response[i + j + 2].ToString()) - 240).ToString();
                                        number = int.Parse(hilfszahl + hilfszahl1);
                                        j = j + (number + 2);
                                        break;
                                    case 0x1F:

                                        // Every listed sub-tag leads to the same empty branch, so
                                        // this switch does not change j.
                                        switch (response[i + j + 2])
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
                                }
                            }
                            i = i + tlv + 1;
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
                            // For example, F0 F4 gives number 4: the value is at i+3 to i+6, and i
                            // += 6 leaves i on its last byte.
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0x23:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0x24:
                            // Three length bytes: for example, F0 F1 F0 gives "0"+"1"+"0", so
                            // number is 10; the value sits at i+4 to i+13, and i += 13.
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(response[i + 3].ToString()) - 240;
                            string hilfszahl3 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1 + hilfszahl3);
                            i = i + (number + 3);
                            break;
                        case 0x27:
                            // The byte after the tag is the result. Zero sends OK at once and
                            // marks success; any other value is looked up in pErrorCodeListe.
                            if (response[i + 1] == 0x00)
                            {
                                // OK goes out in the middle of the walk, before the remaining tags
                                // are read.
                                TCP.Send(OK);
                                rueck.VORGANGSSTATUS = true;
                                i++;
                            }
                            else
                            {
                                IEnumerable<string> enu = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == response[i + 1]).Select(error => error.ErrorDescription);
                                if (enu.Count() != 0)
                                {
                                    rueck.ERROR = enu.First();
                                }
                                else
                                {
                                    // Falls back to the description stored for ErrorByte 0x01;
                                    // First throws InvalidOperationException if no such entry
                                    // exists, and the catch filter below does not take that type.
                                    rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                                }
                                // An error status sets VORGANGSSTATUS to false, yet the walk and
                                // the receipt loop still go on.
                                rueck.VORGANGSSTATUS = false;
                                i++;
                            }
                            break;
                        case 0x29:
                            i = i + 4;
                            break;
                        case 0x2A:
                            // 0x0F is 15, so this fixed field is skipped as fifteen value bytes.
                            i = i + 0x0F;
                            break;
                        case 0x2D:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0x2E:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(response[i + 3].ToString()) - 240;
                            hilfszahl2 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1 + hilfszahl2);
                            i = i + (number + 3);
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
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(response[i + 3].ToString()) - 240;
                            hilfszahl2 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1 + hilfszahl2);
                            i = i + (number + 3);
                            break;
                        case 0x3D:
                            i = i + 3;
                            break;
                        case 0x49:
                            i = i + 2;
                            break;
                        case 0x60:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(response[i + 3].ToString()) - 240;
                            hilfszahl2 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1 + hilfszahl2);
                            i = i + (number + 3);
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
                            // The two bytes become their hex digits: 0x12 0x34 gives "12-34" from
                            // BitConverter, and "1234" once the dash is removed.
                            byte[] belegNr = { response[i + 1], response[i + 2] };
                            rueck.BELEGNUMMER_ENDOFDAY = BitConverter.ToString(belegNr).Replace("-", string.Empty);
                            i = i + 2;
                            break;
                        case 0x88:
                            i = i + 3;
                            break;
                        case 0x8A:
                            // The value 0xFF leaves CARDTYPE untouched; any other byte is written
                            // into its second element.
                            if (response[i + 1] == 0xFF)
                            {
                                i++;
                            }
                            else
                            {
                                rueck.CARDTYPE[1] = response[i + 1];
                                i++;
                            }
                            break;
                        // Reads the number bytes that follow the two length bytes and turns them
                        // into the card name.
                        case 0x8B:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            // For example, F0 F5 gives number 5: the name is copied from i+3 to
                            // i+7, and i += 7 leaves i on its last byte.
                            byte[] name = new byte[number];
                            for (int k = 0; k < number; k++)
                            {
                                name[k] = response[i + k + 3];
                            }
                            // A later 0x8B tag in the same block would overwrite this name.
                            rueck.CARDNAME = CONVERT.toText(name);
                            i = i + (number + 2);
                            break;
                        case 0x8C:
                            i++;
                            break;
                        case 0x9A:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xA0:
                            i++;
                            break;
                        case 0xA7:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xAA:
                            i = i + 3;
                            break;
                        case 0xAF:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(response[i + 3].ToString()) - 240;
                            hilfszahl2 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1 + hilfszahl2);
                            i = i + (number + 3);
                            break;
                        case 0xBA:
                            i = i + 5;
                            break;
                        case 0xD0:
                            i++;
                            break;
                        case 0xD1:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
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
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE2:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE3:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE4:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE5:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE6:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE7:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xE8:
                            i++;
                            break;
                        case 0xE9:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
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
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF2:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF3:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF4:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF5:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF6:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF7:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
                            break;
                        case 0xF8:
                            number = int.Parse(response[i + 1].ToString()) - 240;
                            hilfszahl = number.ToString();
                            number = int.Parse(response[i + 2].ToString()) - 240;
                            hilfszahl1 = number.ToString();
                            number = int.Parse(hilfszahl + hilfszahl1);
                            i = i + (number + 2);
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
                    catch (Exception ex) when (ex is IndexOutOfRangeException || ex is FormatException || ex is OverflowException)
                    {
                        break;
                    }
                    // Stops when a negative length has moved i backwards, which would otherwise
                    // walk the same bytes again. For example, bytes E0 F5 give "-16" and "5", so
                    // number is -165 and i += -163.
                    if (i < start)
                    {
                        break;
                    }
                }
            }
            // Receive FAILED
            else if (last[0] == FAILED[0] && last[1] == FAILED[1])
            {

                // The length check inside the lambda keeps an empty response from throwing; then
                // no entry matches, and the 0x01 fallback is used.
                IEnumerable<string> enu = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => response.Length > 0 && error.ErrorByte == response[0]).Select(error => error.ErrorDescription);
                if (enu.Count() != 0)
                {
                    rueck.ERROR = enu.First();
                }
                else
                {
                    rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                }
                rueck.VORGANGSSTATUS = false;
                // Set although no receipt lines were read, because this failure ends the run
                // before the receipt loop.
                rueck.BELEGCOMPLETE = true;
                // The failure header is acknowledged before returning.
                TCP.Send(OK);
                return rueck;
            }
            // Reached after a status block or after any other header that is not a failure. Each
            // round reads one header and either ends on COMPLETIONBYTE, ends on FAILED, or reads
            // last[2] bytes as one receipt line, acknowledges it and appends its text to Beleg.
            while (COMPLETION == false)
            {
                // The budget is refilled for each line, so it limits each header wait rather than
                // the whole receipt. For example, pTimeout 5 and pMaxStatusInfo 3 give a tick
                // every 4000 ms and ABORT on the fourth tick, about 16 seconds into one wait.
                MAXSTATUSINFO = pMaxStatusInfo;
                TimeoutBeleg.Start();
                do
                {
                    last = TCP.Receive(3);
                } while (last == null && !ABORT);
                // Stopped as soon as the header arrives, so reading the line's data is not timed.
                TimeoutBeleg.Stop();
                // The loop above ends only on a header or on ABORT, so null can reach here only
                // together with ABORT; both cases send ABORTBYTE.
                if (last == null || ABORT == true)
                {
                    TCP.Send(ABORTBYTE);
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // Completion needs no data read; the third byte of its header is not used.
                if (last[0] == COMPLETIONBYTE[0] && last[1] == COMPLETIONBYTE[1])
                {
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                    break;
                }
                else if (last[0] == FAILED[0] && last[1] == FAILED[1])
                {
                    // Read once, without retrying as the other data reads do; null ends the run
                    // without sending OK.
                    response = TCP.Receive(last[2]);

                    if (response == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }

                    IEnumerable<string> enu = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => response.Length > 0 && error.ErrorByte == response[0]).Select(error => error.ErrorDescription); 
                    if (enu.Count() != 0)
                    {
                        rueck.ERROR = enu.First();
                    }
                    else
                    {
                        rueck.ERROR = pErrorCodeListe.ErrorMessages.Cast<ErrorCode>().Where(error => error.ErrorByte == 0x01).Select(error => error.ErrorDescription).First();
                    }
                    // Ends with VORGANGSSTATUS false even if the status block set it to true; the
                    // OK for this header is sent after the loop.
                    COMPLETION = true;
                    rueck.BELEGCOMPLETE = true;
                    rueck.VORGANGSSTATUS = false;
                    break;
                }
                // The third header byte gives this line's byte count; a null read ends the run
                // without acknowledging the line.
                response = TCP.Receive(last[2]);
                if (response == null)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                // Each line is acknowledged before its text is stored; pConvert is the same object
                // as CONVERT.
                TCP.Send(OK);
                rueck.Beleg.Add(pConvert.toText(response));
            }
            // Acknowledges the completion or failure header that ended the loop.
            TCP.Send(OK);
            return rueck;
        }

        /// <summary>
        /// Both intervals come from TIMEOUT in seconds: TIMEOUT 5 gives 5000 ms for TimeoutTimer
        /// and 4000 ms for TimeoutBeleg, and TIMEOUT 1 gives 1000 ms for both.
        /// </summary>
        private void SetTimer()
        {
            TimeoutTimer.Interval = (TIMEOUT * 1000);
            TimeoutTimer.Elapsed -= new ElapsedEventHandler(OnTimedEvent);
            TimeoutTimer.Elapsed += new ElapsedEventHandler(OnTimedEvent);
            TimeoutTimer.AutoReset = true;
            // Setting Enabled to true starts TimeoutTimer here, before the command is sent.
            TimeoutTimer.Enabled = true;

            // The receipt timer runs only in the receipt loop, so it doesn't use up MAXSTATUSINFO
            // during the first wait as well.
            TimeoutBeleg.Interval = (Math.Max(TIMEOUT - 1, 1) * 1000);
            TimeoutBeleg.Elapsed -= new ElapsedEventHandler(OnTimedEventBeleg);
            TimeoutBeleg.Elapsed += new ElapsedEventHandler(OnTimedEventBeleg);
            TimeoutBeleg.AutoReset = true;
            // Left disabled, because the receipt loop starts and stops it around each header wait.
            TimeoutBeleg.Enabled = false;
        }
        /// <summary>
        /// Runs on a thread-pool thread every Interval while TimeoutTimer is enabled. With
        /// pMaxStatusInfo 3, the first three ticks send SENDINTERMEDIATE and bring MAXSTATUSINFO to
        /// 0; the fourth sets ABORT and stops the timer, so the waiting loop gives up.
        /// </summary>
        private void OnTimedEvent(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0x00)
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
        /// Counts down the same MAXSTATUSINFO as OnTimedEvent but sends nothing; TimeoutTimer is
        /// stopped before the receipt loop starts the timer that calls this.
        /// </summary>
        private void OnTimedEventBeleg(Object sender, ElapsedEventArgs e)
        {
            if (MAXSTATUSINFO != 0x00)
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
