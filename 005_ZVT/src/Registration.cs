/*
 * Runs a registration exchange with a payment terminal over a TCP link and reports the outcome in
 * a Rueckgabe object. DoRegistration stores its arguments in fields, sends a 9-byte command built
 * from the password, config byte and currency code, then reads a 3-byte acknowledgement. On the OK
 * acknowledgement it reads a 3-byte header, whose third byte gives the length of the data that
 * follows. It then either maps an error byte to a description, or scans the tagged data fields.
 * The Check helpers compare those fields against the stored fields, so they depend on
 * DoRegistration having set them first.
 */
using System;
using System.Linq;

namespace ZVT
{
    class Registration
    {
        /// <summary>
        /// Created once per Registration, so every DoRegistration call fills and returns this same
        /// instance.
        /// </summary>
        Rueckgabe rueck = new Rueckgabe();
        TCPConnection TCP;
        /// <summary>
        /// These default arrays are replaced in DoRegistration; the send message reads
        /// PASSWORD[0..2] and CURRENCYCODE[0..1], so shorter arguments throw
        /// IndexOutOfRangeException.
        /// </summary>
        byte[] TERMINALID = new byte[4];
        byte[] CURRENCYCODE = new byte[2];
        byte[] PASSWORD = new byte[3];
        byte[] TRANSACTIONFAILED = new byte[] { 0x06, 0x1E};
        /// <summary>
        /// Serves both as the expected acknowledgement and as the reply sent back to the terminal.
        /// </summary>
        byte[] OK = new byte[] { 0x80, 0x00, 0x00 };
        byte[] FEHLER = new byte[] { 0x84, 0x1E };
        ErrorCodeList ERRORCODELISTE;
        byte CONFIGBYTE;
        /// <summary>
        /// Indexed by bit position, most significant bit first: index 0 is bit 7 and index 7 is bit
        /// 0.
        /// </summary>
        String[] PTERROR = { "RFU", "RFU", "RFU", "PT function in vending machine mode", "PT function in filling statin mode", "OPT action necessary.", "Diagnosis necessary.", "PT initialisation necessary."};
        /// <summary>
        /// SequenceEqual needs equal length and contents, so a stored ID that is not 4 bytes never
        /// matches.
        /// </summary>
        private void CheckTerminalID(byte[] pTID)
        {
            if(TERMINALID.SequenceEqual(pTID)){
                rueck.TERMINALIDOK = true;
            }
            else
            {
                rueck.TERMINALIDOK = false;
            }
        }

        /// <summary>
        /// Every set bit overwrites ERROR, so the last set position wins; for example 0x05 gives
        /// "00000101", and index 7 overwrites index 5.
        /// </summary>
        private void CheckStatusByte(char[] pStatusByte)
        {
            for (int i = 0; i < PTERROR.Length; i++)
            {
                if(pStatusByte[i] == '1')
                {
                    rueck.ERROR = PTERROR[i];
                }
            }
        }
        

        private void CheckCurrencyCode(byte[] pCC)
        {
            if (CURRENCYCODE.SequenceEqual(pCC))
            {
                rueck.CURRENCYCODEOK = true;
            }
            else
            {
                rueck.CURRENCYCODEOK = false;
            }
        }

        public Rueckgabe DoRegistration(TCPConnection pTCP, byte[] pPasswd, byte pConfigByte, byte[] pCurrencyCode, byte[] pTerminalID, ErrorCodeList pErrorCodeListe)
        {
            TCP = pTCP;
            PASSWORD = pPasswd;
            CONFIGBYTE = pConfigByte;
            CURRENCYCODE = pCurrencyCode;
            TERMINALID = pTerminalID;
            ERRORCODELISTE = pErrorCodeListe;
            // Both flags are cleared, so a match from an earlier call cannot carry over; a missing
            // field leaves its flag false.
            rueck.SetRueckgabe();

            rueck.CURRENCYCODEOK = false;
            rueck.TERMINALIDOK = false;

            //                              Steuer | Binary Daten | Passwort                 | Konfigbyte(Hex) | Währung
            byte[] SendMSG = new byte[9] { 0x06,0x00,0x06,        PASSWORD[0],PASSWORD[1],PASSWORD[2],      CONFIGBYTE,      CURRENCYCODE[0],CURRENCYCODE[1] };
            // The send result is recorded, but the code reads a reply whatever it is.
            rueck.SENDESTATUS = TCP.Send(SendMSG); //Sendet Byte-Sequenz zum PTplus

            byte[] ACKNAK;
            // A missing acknowledgement returns at once, without sending OK.
            if ((ACKNAK = TCP.Receive(3)) == null)
            {
                return rueck;
            }

            //Acknowledgement positiv
            if (ACKNAK.SequenceEqual(OK))
            {
                if ((ACKNAK = TCP.Receive(3)) == null)
                {
                    rueck.VORGANGSSTATUS = false;
                    return rueck;
                }
                //E-Status-code
                else
                {
                    // The header's third byte (0–255) is the data length; an empty array is
                    // allowed by the Length guard in the query below.
                    byte[] PACKAGE_DATA = TCP.Receive(ACKNAK[2]);

                    if(PACKAGE_DATA == null)
                    {
                        rueck.VORGANGSSTATUS = false;
                        return rueck;
                    }
                    //Fehler
                    if (ACKNAK[0] == TRANSACTIONFAILED[0] && ACKNAK[1] == TRANSACTIONFAILED[1])
                    {
                        // The deferred query runs once for Count and again for First.
                        var errors = from error in ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>() where PACKAGE_DATA.Length > 0 && error.ErrorByte==PACKAGE_DATA[0] select error.ErrorDescription;
                        if(errors.Count() != 0)
                        {
                            rueck.ERROR = errors.First();
                        }
                        else
                        {
                            // Fallback when no entry matches; First throws if the list has no 0x01
                            // entry.
                            rueck.ERROR = (from error in ERRORCODELISTE.ErrorMessages.Cast<ErrorCode>() where error.ErrorByte == 0x01 select error.ErrorDescription).First();
                        }
                        
                        rueck.VORGANGSSTATUS = false;
                        rueck.BELEGCOMPLETE = true;
                        TCP.Send(OK);
                        return rueck;
                    }
                    //kein Fehler
                    else
                    {
                        // Each field is a tag byte followed by a fixed-length value; the branches
                        // move i past the value, and unknown bytes are skipped one at a time.
                        for (int i = 0; i < PACKAGE_DATA.Length; i++) //Loop, um alle Datanfelder auszulesen
                        {
                            //Status Byte Datenfeld
                            if (PACKAGE_DATA[i] == 0x19)
                            {
                                // A tag without its value byte ends the scan.
                                if (i + 1 >= PACKAGE_DATA.Length)
                                {
                                    break;
                                }
                                char[] binStatusByte = Convert.ToString(PACKAGE_DATA[i + 1], 2).PadLeft(8, '0').ToCharArray();
                                CheckStatusByte(binStatusByte);
                                i++;
                            }
                            //TerminalID Datenfeld
                            else if (PACKAGE_DATA[i] == 0x29)
                            {
                                // The four ID bytes must fit; with a length of 5 and i = 0,
                                // indices 1–4 are read.
                                if (i + 4 >= PACKAGE_DATA.Length)
                                {
                                    break;
                                }
                                byte[] byteTID = new byte[4];
                                for (int j = 1; j < 5; j++)
                                {
                                    byteTID[j - 1] = PACKAGE_DATA[i + j];
                                }
                                CheckTerminalID(byteTID);
                                i = i + 4;
                            }
                            //Currency Datenfeld
                            else if (PACKAGE_DATA[i] == 0x49)
                            {
                                // Two currency bytes must follow the tag, or the scan ends.
                                if (i + 2 >= PACKAGE_DATA.Length)
                                {
                                    break;
                                }
                                byte[] byteCC = new byte[2];
                                for (int j = 1; j < 3; j++)
                                {
                                    byteCC[j - 1] = PACKAGE_DATA[i + j];
                                }
                                CheckCurrencyCode(byteCC);
                                i = i + 2;
                            }
                        }

                        // Success needs both the terminal ID and currency fields present and
                        // matching.
                        rueck.VORGANGSSTATUS = rueck.CURRENCYCODEOK && rueck.TERMINALIDOK;
                    }                
                }            
            }
            else
            {//Fehler
                // Other non-OK acknowledgements leave VORGANGSSTATUS untouched here.
                if (ACKNAK[0] == FEHLER[0] && ACKNAK[1] == FEHLER[1])
                {
                    rueck.VORGANGSSTATUS = false;
                }
            }           
            // Reached after data parsing, and after a non-OK acknowledgement.
            TCP.Send(OK);
            return rueck;
        }
    }
}
