/*
 * Exposes a payment-terminal client to COM callers. Each public operation checks a caller-set DLL
 * password and then runs Registration. Registration, through SetupZVT, rebuilds the helper
 * objects, reloads settings from the JSON file (or writes defaults to it), converts them to
 * protocol bytes, opens a new TCPConnection and registers with a config byte. The operation then
 * computes its own bytes, hands TCP and those arrays to its transaction helper, and re-registers
 * to request the receipt again while the result reports it incomplete. Results come back as
 * semicolon-separated strings whose first field is True or False.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.IO;

namespace ZVT
{
    /// <summary>
    /// AutoDual with ComVisible(true) exposes the public methods and public fields to COM clients.
    /// Callers set E_AMOUNT, E_PASSWD_DLL, E_RECEIPTNUMBER, E_REPRINTFROM and E_REPRINTTO, and
    /// optionally E_SPEICHERORTJSON, on the instance before invoking an operation.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComVisible(true)]
    public class ZVT
    {
        #region vars

        /// <summary>
        /// Null until the first SetupZVT. Every SetupZVT disposes the previous connection and
        /// creates a new one, so each Registration, including those inside the receipt retry loops,
        /// works on a fresh connection.
        /// </summary>
        private TCPConnection TCP;
        /// <summary>
        /// These helpers are rebuilt on every SetupZVT, so no state they hold outlives one
        /// Registration. A result carried from one receipt retry to the next travels in the
        /// Rueckgabe value, not in the helpers.
        /// </summary>
        private Converter CONVERTER = new Converter();
        private PrintToFile PTF = new PrintToFile();

        //transactions
        private Registration REG = new Registration();
        private LogOut LOUT = new LogOut();
        private Authorization AUTH = new Authorization();
        private Reversal REVERSE = new Reversal();
        private Refund REFUND = new Refund();
        private EndOfDay EOD = new EndOfDay();
        private Diagnosis DIAG = new Diagnosis();
        private ReprintReceipt REPRINT = new ReprintReceipt();
        private ErrorCodeList ERRORCODELISTE = new ErrorCodeList();

        /// <summary>
        /// SetupZVT replaces this with the deserialized settings, or with a default instance that
        /// it then writes to the JSON file.
        /// </summary>
        private ZVTData data = new ZVTData(); //Lese die Eingaben aus Datei ein
        private RepeatReceipt repeat = new RepeatReceipt();

        private List<string> BELEG = new List<string>();

        byte[] OK = { 128, 0, 0 };

        byte CONFIGBYTE;
        /// <summary>
        /// Filled from the setting strings by the Compute methods. The array lengths fix how many
        /// hex digits each setting may have; CONFIGBYTE is set in Registration.
        /// </summary>
        private byte[] PASSWD = new byte[3];
        private byte[] CURRENCYCODE = new byte[2];
        private byte[] TERMINALID = new byte[4];
        private byte[] AMOUNT = new byte[6];
        private byte[] RECEIPTNUMBER = new byte[2];
        byte TIMEOUT;
        byte MAXSTATUSINFO;

        string PASSWORD_DLL = "8Hobbits=1Hobbyte";
        string FalschesPasswd = "";
        string AllgemeinerFehler = "Es ist ein Fehler aufgetreten. Bitte die Anzeige am Terminal überprüfen.";

        /// <summary>
        /// Initial values only: SetupZVT overwrites each of these E_ settings from data before any
        /// of them is converted to bytes.
        /// </summary>
        string E_PASSWORD = "000000";
        string E_CURRENCYCODE = "0978";
        string E_TERMINALID = "54018034";
        string E_TERMINALPORT = "22000";
        string E_TERMINALIP = "192.168.1.133";
        /// <summary>
        /// Set by the COM caller and never loaded from the JSON file. Only CheckPasswd and the
        /// Compute methods read them.
        /// </summary>
        public string E_RECEIPTNUMBER = "";
        public string E_PASSWD_DLL = "";
        public string E_AMOUNT = "";

        string E_SPEICHERORTBELEGE = Environment.CurrentDirectory;
        string E_SPEICHERORTPROTOKOLL = Environment.CurrentDirectory;
        /// <summary>
        /// Path of the settings file, read on every SetupZVT, so changing it affects the next
        /// operation. The two folder fields above are overwritten from the settings.
        /// </summary>
        public string E_SPEICHERORTJSON = Environment.CurrentDirectory + @"\ZVT.json";
        string E_PROTOKOLLAN = "1";

        string E_PRINTBYECR = "1";
        string E_PRINTADMINBYECR = "1";
        string E_STATUSINFORMATION = "0";
        string E_AMOUNTINPUTONPTNOTPOSSIBLE = "1";
        string E_STARTADMINFUNCTIONONPT = "1";
        string E_RFU = "0";
        string E_PRINTOUTVIAECRUSINGCOM = "1";
        string E_TIMEOUT = "45";
        string E_MAXSTATUSINFORMATION = "02";
        public string E_REPRINTFROM = "";
        public string E_REPRINTTO = "";

        /// <summary>
        /// Bound of the retry counter. The loops run while i &lt;= REPEATRECEIPT, so with 1 at most
        /// two receipt retries follow the first attempt.
        /// </summary>
        private int REPEATRECEIPT = 1;

        string[] BELEGTYPEN = { "Händlerbeleg", "Kundenbeleg", "Diagnose", "Selftest", "Nachdruck", "EndOfDay" };
        #endregion

        /// <summary>
        /// Before the first operation these getters return the field initializers; afterwards they
        /// return the values loaded by SetupZVT.
        /// </summary>
        public string GetSpeicherortBeleg()
        {
            return E_SPEICHERORTBELEGE;
        }

        public string GetSpeicherortProtokoll()
        {
            return E_SPEICHERORTPROTOKOLL;
        }

        public string GetPrintByECR()
        {
            return E_PRINTBYECR;
        }

        public string GetPrintAdminByECR()
        {
            return E_PRINTADMINBYECR;
        }

        #region methods
        /// <summary>
        /// Ordinal comparison of the caller-set E_PASSWD_DLL with PASSWORD_DLL. The public
        /// transaction methods except Registration call this before anything else.
        /// </summary>
        private bool CheckPasswd()
        {
            return (E_PASSWD_DLL.Equals(PASSWORD_DLL));
        }

        /*
         * ComputeTimePasswdTiDcc: berechnet die Bytes für die Zeit, das Passwort, die ID des Terminals und den Currencycode
         */
        private void ComputeTimePasswdTiDcc()
        {
            //auslesen des Passwortes aus dem JSON (hex)
            int j = 0;
            // Reads E_PASSWORD two characters at a time as hex, so "000000" becomes three zero
            // bytes. PASSWD has three slots, so more than six characters raise
            // IndexOutOfRangeException, and a non-hex pair raises FormatException.
            for (int i = 0; i < E_PASSWORD.Length; i += 2)
            {
                PASSWD[j] = Convert.ToByte(E_PASSWORD.Substring(i, 2), 16);
                j++;
            }

            // Parsed as decimal, not hex: "45" gives 45. Values outside 0–255 throw
            // OverflowException.
            TIMEOUT = Convert.ToByte(E_TIMEOUT);

            //auslesen der ID des Terminals aus dem JSON (hex)
            j = 0;
            // Same hex-pair reading into four bytes: "12345678" gives 0x12 0x34 0x56 0x78.
            for (int i = 0; i < E_TERMINALID.Length; i += 2)
            {
                TERMINALID[j] = Convert.ToByte(E_TERMINALID.Substring(i, 2), 16);
                j++;
            }

            //auslesen der ID der Währung aus dem JSON (Default: EUR)
            CURRENCYCODE[0] = Convert.ToByte(E_CURRENCYCODE.Substring(0, 2), 16);
            // "0978" gives 0x09 and 0x78. Fewer than four characters make Substring throw.
            CURRENCYCODE[1] = Convert.ToByte(E_CURRENCYCODE.Substring(2, 2), 16);
        }

        /*
         * ComputeAmount: berechnet die/den anzuhängende Nullen/Nullen und berechnet die Bytes für den Betrag
         */
        private void ComputeAmount()
        {
            //Baute den Amount auf (wandelt aus int (Sonderzeichen ASCII->ZVT erforderlich) in Bcd um) 
            //Dazu soll der Betrag im Hexadezimal-System angezeigt werden
            //Damit das funktioniert, wird der Betrag mit 0 aufgefüllt, falls er nicht 12 stellig ist

            int j = 0;
            // Left-pads E_AMOUNT with zeros to twelve characters: "1250" becomes "000000001250".
            string tmp = "";

            for (int i = 0; i < 12 - E_AMOUNT.Length; i++)
            {
                tmp += "0";
            }

            tmp += E_AMOUNT;

            // Parsing decimal digit pairs as hex yields packed BCD, so "000000001250" gives 00 00
            // 00 00 12 50. An E_AMOUNT longer than twelve characters gets no padding, and only its
            // first twelve characters are read.
            for (int i = 0; i < 12; i += 2)
            {
                AMOUNT[j] = Convert.ToByte(tmp.Substring(i, 2), 16);
                j++;
            }
        }

        /*
         * ComputeMaxStatusInfo: berechnet die Bytes für die Länge der Statusinformationen, welche max. empfangen werden soll
         */
        private void ComputeMaxStatusInfo()
        {
            // Decimal parse: "02" gives 2.
            MAXSTATUSINFO = Convert.ToByte(E_MAXSTATUSINFORMATION);
        }

        /*
         * ComputeReceiptNumber: berechnet das Bytes für die Belegnummer, welche für Storno benötigt wird
         */
        private void ComputeReceiptNumber()
        {
            //nummer brennt sich auf 2 Bytes in den ArrayIndex 0 und 1 ein
            RECEIPTNUMBER[0] = Convert.ToByte(E_RECEIPTNUMBER.Substring(0, 2), 16);
            // Uses the first four characters: "0012" gives 0x00 0x12. Fewer characters make
            // Substring throw ArgumentOutOfRangeException. Reversal is the only caller.
            RECEIPTNUMBER[1] = Convert.ToByte(E_RECEIPTNUMBER.Substring(2, 2), 16);
        }

        byte[] RECEIPTFROM = new byte[2];
        byte[] RECEIPTTO = new byte[2];

        /// <summary>
        /// Same two-byte reading as ComputeReceiptNumber for the reprint range. Both strings need
        /// at least four hex characters. Reprint is the only caller.
        /// </summary>
        private void ComputeReceiptFromTo()
        {
            //nummer brennt sich auf 2 Bytes in den ArrayIndex 0 und 1 ein
            RECEIPTFROM[0] = Convert.ToByte(E_REPRINTFROM.Substring(0, 2), 16);
            RECEIPTFROM[1] = Convert.ToByte(E_REPRINTFROM.Substring(2, 2), 16);

            RECEIPTTO[0] = Convert.ToByte(E_REPRINTTO.Substring(0, 2), 16);
            RECEIPTTO[1] = Convert.ToByte(E_REPRINTTO.Substring(2, 2), 16);
        }

        /// <summary>
        /// Returns "True;" or "False;&lt;text&gt;". The order matters: settings must be loaded
        /// before ComputeTimePasswdTiDcc converts them, and TIMEOUT must exist before the new
        /// TCPConnection receives it.
        /// </summary>
        private string SetupZVT()
        {
            Rueckgabe r = new Rueckgabe();

            CONVERTER = null;
            PTF = null;

            REG = null;
            LOUT = null;
            AUTH = null;
            REVERSE = null;
            REFUND = null;
            EOD = null;
            DIAG = null;
            REPRINT = null;

            ERRORCODELISTE = null;

            data = null;
            repeat = null;

            // Each call starts from fresh helpers and a default ZVTData, so an unreadable settings
            // file gives the defaults rather than values from an earlier call.
            CONVERTER = new Converter();
            PTF = new PrintToFile();

            REG = new Registration();
            LOUT = new LogOut();
            AUTH = new Authorization();
            REVERSE = new Reversal();
            REFUND = new Refund();
            EOD = new EndOfDay();
            DIAG = new Diagnosis();
            REPRINT = new ReprintReceipt();
            ERRORCODELISTE = new ErrorCodeList();

            data = new ZVTData();
            repeat = new RepeatReceipt();

            string jsonDataString;

            try
            {
                // Any read failure, such as a missing file or a bad path, is handled like a
                // missing file. The defaults below are then written out.
                jsonDataString = File.ReadAllText(E_SPEICHERORTJSON);
            }
            catch (Exception)
            {
                jsonDataString = null;
            }

            if (jsonDataString != null)
            {
                try
                {
                    // Keys missing from the file keep the field initializers of ZVTData, because
                    // the deserializer fills a freshly constructed instance.
                    // An empty file gives no object and is reported like a broken one.
                    data = (JsonConvert.DeserializeObject<ZVTData>(jsonDataString)) ?? throw new JsonException(); //ZVTData ausgelesen
                    r.VORGANGSSTATUS = true;
                }
                catch (JsonException)
                {
                    r.VORGANGSSTATUS = false;
                    r.ERROR = "Fehlerhafter JSON-String. Bitte die Einstellungsdatei überprüfen.";
                    // Returns before the E_ fields, bytes or connection are touched, so they keep
                    // what the previous call loaded.
                    return (r.VORGANGSSTATUS.ToString() + ";" + r.ERROR);
                }
            }
            else
            {
                // Writes the defaults so the file exists for the next call. An exception from
                // WriteAllText is not caught here.
                string serializedString = JsonConvert.SerializeObject(data, Formatting.Indented);
                File.WriteAllText(E_SPEICHERORTJSON, serializedString);
            }

            E_TERMINALIP = data.IpAdresseTerminal;
            E_TERMINALPORT = data.Port;
            E_TIMEOUT = data.Timeout;
            E_SPEICHERORTBELEGE = data.SpeicherortBelege;
            E_PASSWORD = data.Passwort;
            E_TERMINALID = data.TerminalID;
            E_CURRENCYCODE = data.CurrencyCode;
            E_SPEICHERORTPROTOKOLL = data.SpeicherortProtokoll;
            E_PROTOKOLLAN = data.ProtokollAn;

            // The seven flag settings copied from here on must each be a single "0" or "1",
            // because Registration concatenates them into a binary string.
            E_PRINTOUTVIAECRUSINGCOM = data.ReceiptprintoutViaEcrUsing06D1;
            E_RFU = data.RFU; //RFU
            E_STARTADMINFUNCTIONONPT = data.StartAdminFunctionOnPtNotPossible;
            E_AMOUNTINPUTONPTNOTPOSSIBLE = data.AmountinputOnPtNotPossible;
            E_STATUSINFORMATION = data.ECRrequiredStatusinformation;
            E_PRINTADMINBYECR = data.PrintAdminByECR;
            E_PRINTBYECR = data.PrintByECR;
            E_MAXSTATUSINFORMATION = data.MaxStatusinformation;

            ComputeTimePasswdTiDcc();

            try
            {
                // On the first call TCP is null. The resulting exception is swallowed, as is any
                // failure while disposing an older connection.
                TCP.Dispose();
            }
            catch (Exception)
            {

            }

            TCP = new TCPConnection(E_TERMINALIP, E_TERMINALPORT, TIMEOUT, E_SPEICHERORTPROTOKOLL, E_PROTOKOLLAN);

            // A connection error sets the status to False and appends the connection's message
            // text.
            if (TCP.ERROR != "")
            {
                r.VORGANGSSTATUS = false;
                r.ERROR += TCP.ERROR;
            }

            return (r.VORGANGSSTATUS.ToString() + ";" + r.ERROR);
        }
        #endregion

        #region public methods
        /*
         * Registration: baut eine Verbindung auf und führt die Registrierung durch
         */

        public string Registration()
        {
            // Runs the whole SetupZVT first, so every operation that calls Registration reconnects
            // and reloads the settings.
            string status = SetupZVT();

            // bool.ToString gives "False", so a failed setup string is passed through unchanged.
            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            // Bits from most to least significant: printout via ECR, RFU, admin function, amount
            // input, status information, admin print by ECR, print by ECR, and a fixed 0. Any
            // other character makes Convert.ToByte(…, 2) throw FormatException.
            string configString = E_PRINTOUTVIAECRUSINGCOM + E_RFU + E_STARTADMINFUNCTIONONPT + E_AMOUNTINPUTONPTNOTPOSSIBLE + E_STATUSINFORMATION + E_PRINTADMINBYECR + E_PRINTBYECR + "0";

            // With the defaults, "10110110" gives 0xB6, which is 182.
            CONFIGBYTE = Convert.ToByte(configString, 2);

            Rueckgabe r = REG.DoRegistration(TCP, PASSWD, CONFIGBYTE, CURRENCYCODE, TERMINALID, ERRORCODELISTE);

            // When the send succeeded but the process failed with no error text, the generic
            // AllgemeinerFehler is used. The other operations apply the same rule, except
            // RepeatReceipt.
            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            // Reports True only when both the send and the process succeeded.
            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" + r.ERROR);
        }

        /*
         * Authorization: baut die Verbindung auf und führt die Autorisierung anhand der Parameter aus
         */
        public string Authorization()
        {
            // On a password mismatch, FalschesPasswd is returned as is, before any connection is
            // made.
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeAmount();
            // Must follow Registration, because E_MAXSTATUSINFORMATION is loaded from the settings
            // only inside SetupZVT.
            ComputeMaxStatusInfo();

            Rueckgabe r = AUTH.SendTransaction(TCP, ERRORCODELISTE, CONVERTER, AMOUNT, CURRENCYCODE, TIMEOUT, MAXSTATUSINFO, E_PRINTBYECR);

            // Each retry re-registers, which means a new connection and new helpers, and passes
            // the previous result to DoRepeatReceipt. A failed re-registration returns its status,
            // and nothing is printed.
            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            // PrintToFile stores the receipts under E_SPEICHERORTBELEGE. The return string's last
            // three fields are its merchant name, customer name and merchant number.
            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            //fills cardtype[0] if Cardtype is smaller than 100
            if (r.CARDTYPE[0] == 0 && r.CARDTYPE[1] != 0)
            {
                // CARDTYPE {0, 5} becomes {255, 5}, and the sum returned below is 260. {1, 2}
                // stays unchanged and sums to 3, and {0, 0} gives 0.
                r.CARDTYPE[0] = 255;
            }

            //return status
            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" +
                r.ERROR + ";" +
                (r.CARDTYPE[0] + r.CARDTYPE[1]) + ";" +
                r.CARDNAME + ";" +
                p.BELEGNAME_HAENDLER + ";" +
                p.BELEGNAME_KUNDE + ";" +
                p.BELEGNUMMER_HAENDLER);
        }

        /*
        * RepeatReceipt: führt die Wiederholung aus
         */
        public string RepeatReceipt()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeMaxStatusInfo();

            Rueckgabe r = new Rueckgabe();

            // Starts from an empty Rueckgabe as the previous result and makes a single attempt,
            // with no retry loop.
            r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            // Unlike the other operations, this leaves an empty error text as it is. It returns
            // the duplicate receipt's name and number.
            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" +
                r.ERROR + ";" +
                p.BELEGNAME_DUPLIKAT + ";" +
                p.BELEGNUMMER_DUPLIKAT);
        }

        public string Diagnosis()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeMaxStatusInfo();

            // Unlike end of day, refund, reversal and reprint, no PASSWD is passed here.
            Rueckgabe r = DIAG.DoDiagnosis(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                TIMEOUT,
                MAXSTATUSINFO,
                E_PRINTBYECR);

            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" +
            r.ERROR + ";" +
            p.BELEGNAME_DIAGNOSE + ";" +
            p.BELEGNUMMER_DIAGNOSE);
        }

        public string EndOfDay()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeMaxStatusInfo();

            // Receives PASSWD, and its incomplete receipt is retried by the same loop as the other
            // operations.
            Rueckgabe r = EOD.DoEndOfDay(TCP, CONVERTER, ERRORCODELISTE, PASSWD, TIMEOUT, MAXSTATUSINFO, E_PRINTBYECR);

            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" +
            r.ERROR + ";" +
            p.BELEGNAME_ENDOFDAY + ";" +
            p.BELEGNUMMER_ENDOFDAY);
        }

        public string LogOut()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            // Only TCP is passed in. No receipt loop or printing follows.
            Rueckgabe r = LOUT.DoLogOut(TCP);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" + r.ERROR);
        }

        public string Refund()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeAmount();
            ComputeMaxStatusInfo();

            // AMOUNT comes from ComputeAmount just above, which ran after Registration.
            Rueckgabe r = REFUND.DoRefund(TCP, CONVERTER, PASSWD, AMOUNT, CURRENCYCODE, MAXSTATUSINFO, TIMEOUT, ERRORCODELISTE, E_PRINTBYECR);

            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            // Unlike Authorization, the two card-type bytes are joined as decimal strings with no
            // 255 fill, so {0, 5} gives "05".
            return ((r.VORGANGSSTATUS && r.SENDESTATUS).ToString() + ";" +
            r.ERROR + ";" +
            r.CARDTYPE[0].ToString() + r.CARDTYPE[1].ToString() + ";" +
            r.CARDNAME + ";" +
            p.BELEGNAME_HAENDLER + ";" +
            p.BELEGNAME_KUNDE + ";" +
            p.BELEGNUMMER_HAENDLER);
        }

        public string Reversal()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }

            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            // An exception thrown by ComputeReceiptNumber is not caught here. It leaves Reversal
            // after Registration has already connected.
            ComputeReceiptNumber();
            ComputeMaxStatusInfo();

            Rueckgabe r = REVERSE.DoReversal(TCP, CONVERTER, PASSWD, RECEIPTNUMBER, TIMEOUT, MAXSTATUSINFO, ERRORCODELISTE, E_PRINTBYECR);

            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            // Same fields as Refund: status, error, card type, card name, merchant and customer
            // receipt names, and the merchant receipt number.
            return ((r.SENDESTATUS && r.VORGANGSSTATUS).ToString() + ";" +
            r.ERROR + ";" +
            r.CARDTYPE[0].ToString() + r.CARDTYPE[1].ToString() + ";" +
            r.CARDNAME + ";" +
            p.BELEGNAME_HAENDLER + ";" +
            p.BELEGNAME_KUNDE + ";" +
            p.BELEGNUMMER_HAENDLER);
        }

        public string Reprint()
        {
            if (!CheckPasswd())
            {
                return FalschesPasswd;
            }
            string status = (this.Registration());

            if (status.Split(';').First().Equals("False"))
            {
                return status;
            }

            ComputeReceiptFromTo();
            ComputeMaxStatusInfo();

            // RECEIPTFROM and RECEIPTTO were filled by ComputeReceiptFromTo after Registration.
            Rueckgabe r = REPRINT.DoReprintReceipt(TCP, CONVERTER, ERRORCODELISTE, PASSWD, RECEIPTFROM, RECEIPTTO, MAXSTATUSINFO, TIMEOUT, E_PRINTBYECR);

            for (int i = 0; r.BELEGCOMPLETE == false && i <= REPEATRECEIPT; i++)
            {
                status = (this.Registration());

                if (status.Split(';').First().Equals("False"))
                {
                    return status;
                }

                r = repeat.DoRepeatReceipt(
                TCP,
                CONVERTER,
                ERRORCODELISTE,
                PASSWD,
                MAXSTATUSINFO,
                TIMEOUT,
                r,
                E_PRINTBYECR);
            }

            Rueckgabe p = PTF.Print(r, E_SPEICHERORTBELEGE);

            if (r.SENDESTATUS == true && r.VORGANGSSTATUS == false && r.ERROR == "")
            {
                r.ERROR = AllgemeinerFehler;
            }

            return ((r.SENDESTATUS && r.VORGANGSSTATUS).ToString() + ";" +
            r.ERROR + ";" +
            p.BELEGNAME_NACHDRUCK + ";" +
            p.BELEGNUMMER_NACHDRUCK);
        }

        /*GetVersion
         * Liefert die Version der DLL-Datei
         */
        public string GetVersion()
        {
            // Returns the AssemblyVersion in its four-part major.minor.build.revision form.
            return Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }
        #endregion
    }

    /// <summary>
    /// The field names are the JSON keys of the settings file. The initializers are the defaults
    /// written when no file can be read, and every value stays a string until SetupZVT and the
    /// Compute methods convert it.
    /// </summary>
    internal class ZVTData
    {
        public string IpAdresseTerminal = "192.168.1.133";
        public string Port = "22000";
        public string Timeout = "45";
        /// <summary>
        /// These folders replace the current-directory initializers of the E_ fields once SetupZVT
        /// has run.
        /// </summary>
        public string SpeicherortBelege = @"C:\";
        public string SpeicherortProtokoll = @"C:\";
        public string ProtokollAn = "1";
        public string Passwort = "000000";
        public string TerminalID = "54018034";
        public string CurrencyCode = "0978";
        /// <summary>
        /// MaxStatusinformation and Timeout are parsed as decimal; Passwort, TerminalID and
        /// CurrencyCode are parsed as hex pairs.
        /// </summary>
        public string MaxStatusinformation = "02";
        public string PrintByECR = "1";
        public string PrintAdminByECR = "1";
        public string ECRrequiredStatusinformation = "0";
        public string AmountinputOnPtNotPossible = "1";
        public string RFU = "0";
        public string ReceiptprintoutViaEcrUsing06D1 = "1";
        public string StartAdminFunctionOnPtNotPossible = "1";
    }

    internal class ZVTCharactersetASCII
    {
        public byte ID { get; set; }
        public string C { get; set; }
    }
}
