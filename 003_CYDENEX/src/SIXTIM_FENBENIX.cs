/*
 * Drives a SIX payment terminal through the TimApi library and exposes the results as plain fields
 * and properties. The terminal is created by SixTIM_Init and set up by SixTIM_Login, which also
 * stores the auto-commit flag that SixTIM_Buchen reads later. Each operation calls
 * SixTIM_ErrorReset first. It then routes any exception to SetExceptionValues_TE or
 * SetExceptionValues_SE instead of rethrowing, so callers check SixTIM_Resultat_Code after each
 * call. Receipts, reference numbers and card details from the last operation stay in the fields
 * until the next reset or booking reads them.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using SIX.TimApi;
using SIX.TimApi.Constants;

namespace CYDENEX
{
    public class SIXTIM_FENBENIX
    {
        /// <summary>
        /// Error sum for the current call: 0 means success, a TimException adds 1 and any other
        /// exception adds 2. It is cleared by SixTIM_ErrorReset at the start of each operation.
        /// </summary>
        public int GLOBAL_Erg_Code;
        public string GLOBAL_Erg_SE;
        public string GLOBAL_Erg_TE;

        public string G_Waehrung;
        public string G_DLLVersion;
        public int G_Betrag;
        public bool G_AutoCommit_Einstellung_aus_Konfig;
        public bool G_AutoLogin_Einstellung_aus_Konfig;
        public bool G_AutoConnect_Einstellung_aus_Konfig;
        public bool G_DLL_Freischaltung;
        public string SIX_AktualReceipt1;
        public string SIX_AktualReceipt2;
        /// <summary>
        /// Created in SixTIM_Init. Before that it is null, so the other operations fail with a
        /// system error (code 2) rather than throwing to the caller.
        /// </summary>
        public TerminalSettings six_TermSettings;
        public Terminal six_Terminal;
        public Brand six_Brands;
        public TransactionResponse six_trxResponse;
        public ConfigData six_ConfigData;
        public Setting six_Setting;
        /// <summary>
        /// Filled from the terminal response after each booking, and "" when the response has no
        /// value.
        /// </summary>
        public string G_TransaktionsRefNummer;
        /// <summary>
        /// Serves both as output of a booking and as input to a reversal, which sends this value as
        /// TransSeq before the new response overwrites it.
        /// </summary>
        public string G_TransaktionsSeqNummer;
        public string G_TransaktionsTrxRefNummer;
        /// <summary>
        /// Slots 1 to 3 receive brand, tender name and AID from a booking. Slots 4 and 5 are only
        /// cleared, and slot 0 is never written.
        /// </summary>
        public string[] G_UsedCard;
        public string G_KartenTyp;
        public string G_StringTemp;
        public string G_HaendlerBeleg;
        /// <summary>
        /// Step marker set before risky statements and inserted into error texts, so "Z-Transaktion
        /// (F) ..." shows the failure came from the terminal transaction call.
        /// </summary>
        public string D_POS;

        public SIXTIM_FENBENIX()
        {
            // Size 6 so that indices 1 to 5 can be used, as SixTIM_Buchen and the indexer do.
            G_UsedCard = new string[6];
        }

        public void Main()
        {
        }

        public void SixTIM_Init()
        {
            // Runs before the try so that a failed init leaves no error or receipt text from an
            // earlier call.
            SixTIM_ErrorReset();
            try
            {
                six_TermSettings = new TerminalSettings();
                six_Terminal = new Terminal(six_TermSettings);
            }
            catch (TimException timEx)
            {
                // Records the exception in the Visual Basic Err state and clears it again after
                // the message is stored, so Err does not keep it once the handler ends.
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "INIT war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "INIT war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        public void SixTIM_Login()
        {
            SixTIM_ErrorReset();
            try
            {
                D_POS = "A";
                // These three flags are read from the settings created in SixTIM_Init.
                // SixTIM_Buchen later uses the AutoCommit copy to decide whether it must call
                // Commit itself.
                G_AutoCommit_Einstellung_aus_Konfig = six_TermSettings.AutoCommit;
                G_AutoLogin_Einstellung_aus_Konfig = six_TermSettings.AutoLogin;
                G_AutoConnect_Einstellung_aus_Konfig = six_TermSettings.AutoConnect;
                D_POS = "B";
                // An explicit Login is only needed when the terminal settings do not already log
                // in on their own.
                if (!G_AutoLogin_Einstellung_aus_Konfig)
                {
                    six_Terminal.Login();
                }
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Login (" + D_POS + ") war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Login (" + D_POS + ") war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            // Placed after the try/catch, so it runs even when the login failed.
            six_Setting = new Setting(SettingType.Language, "de");
        }

        public void SixTIM_Logout()
        {
            SixTIM_ErrorReset();
            try
            {
                six_Terminal.Logout();
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Logout war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Logout war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        public void SixTIM_Activate()
        {
            SixTIM_ErrorReset();
            try
            {
                ActivateResponse activateResponse = six_Terminal.Activate();
                SIX_AktualReceipt1 = activateResponse.PrintData.MerchantReceipt;
                // Text comparison ignores case, so "j" also matches. The cardholder copy is only
                // kept when the merchant-receipt option is "J"; otherwise SIX_AktualReceipt2 stays
                // "" from the reset.
                if (Operators.CompareString(G_HaendlerBeleg, "J", TextCompare: true) == 0)
                {
                    SIX_AktualReceipt2 = activateResponse.PrintData.CardholderReceipt;
                }
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Aktivierung war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Aktivierung war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        public void SixTIM_Deactivate()
        {
            SixTIM_ErrorReset();
            try
            {
                DeactivateResponse deactivateResponse = six_Terminal.Deactivate();
                SIX_AktualReceipt1 = deactivateResponse.PrintData.MerchantReceipt;
                if (Operators.CompareString(G_HaendlerBeleg, "J", TextCompare: true) == 0)
                {
                    SIX_AktualReceipt2 = deactivateResponse.PrintData.CardholderReceipt;
                }
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Deaktivierung war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Deaktivierung war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        public void SixTIM_Reboot()
        {
            SixTIM_ErrorReset();
            try
            {
                six_Terminal.Reboot();
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Reboot war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Reboot war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Read-only in effect: the setter ignores the value. The same holds for the other
        /// properties with empty setters below.
        /// </summary>
        public int SixTIM_Resultat_Code
        {
            get
            {
                return GLOBAL_Erg_Code;
            }
            set
            {
            }
        }

        public string SixTIM_Resultat_TE
        {
            get
            {
                return GLOBAL_Erg_TE;
            }
            set
            {
            }
        }

        public string SixTIM_Resultat_SE
        {
            get
            {
                return GLOBAL_Erg_SE;
            }
            set
            {
            }
        }

        public string SixTIM_HaendlerBeleg
        {
            get
            {
                return G_HaendlerBeleg;
            }
            set
            {
                // Stored upper-cased. The later comparisons with "J" ignore case as well.
                G_HaendlerBeleg = Strings.UCase(value);
            }
        }

        public string SixTIM_Waehrung
        {
            get
            {
                return G_Waehrung;
            }
            set
            {
                G_Waehrung = value;
            }
        }

        public string SixTIM_DLLVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                G_DLLVersion = "TimAPI V" + Terminal.TimApiVersion + "/CydeNex V" + version.ToString();
                return G_DLLVersion;
            }
            set
            {
            }
        }

        public int SixTIM_Betrag
        {
            get
            {
                return G_Betrag;
            }
            set
            {
                G_Betrag = value;
            }
        }

        public string SixTIM_Beleg1
        {
            get
            {
                return SIX_AktualReceipt1;
            }
            set
            {
            }
        }

        public string SixTIM_Beleg2
        {
            get
            {
                return SIX_AktualReceipt2;
            }
            set
            {
            }
        }

        /// <summary>
        /// Clears the result code, both error texts and both receipts, but not the reference
        /// numbers or card data from the last booking.
        /// </summary>
        public void SixTIM_ErrorReset()
        {
            GLOBAL_Erg_Code = 0;
            GLOBAL_Erg_TE = "";
            GLOBAL_Erg_SE = "";
            SIX_AktualReceipt1 = "";
            SIX_AktualReceipt2 = "";
        }

        public string SixTIM_Freischaltung
        {
            get
            {
                return Conversions.ToString(G_DLL_Freischaltung);
            }
            // Sets the unlock flag to true only when the assigned text equals a fixed key (case
            // ignored). Any other value, including a later wrong one, locks booking again.
            set
            {
                if (Operators.CompareString(value, Conversions.ToString(Strings.Chr(167)) + "fenbenix4" + Strings.UCase("all") + "&", TextCompare: true) == 0)
                {
                    G_DLL_Freischaltung = true;
                }
                else
                {
                    G_DLL_Freischaltung = false;
                }
            }
        }

        public void SixTIM_Balance()
        {
            SixTIM_ErrorReset();
            try
            {
                BalanceResponse balanceResponse = six_Terminal.Balance();
                SIX_AktualReceipt1 = balanceResponse.PrintData.MerchantReceipt;
                if (Operators.CompareString(G_HaendlerBeleg, "J", TextCompare: true) == 0)
                {
                    SIX_AktualReceipt2 = balanceResponse.PrintData.CardholderReceipt;
                }
                // After a balance the terminal is rebooted inside the same try, so a reboot
                // failure is reported as "Balance war nicht erfolgreich."
                six_Terminal.Reboot();
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                SetExceptionValues_TE(timEx, "Balance war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, "Balance war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
        }

        public void SixTIM_Buchen(string str_Art)
        {
            SixTIM_ErrorReset();
            // Without a successful unlock through SixTIM_Freischaltung, booking shows a message
            // box and returns with result code 0, having sent nothing to the terminal.
            if (!G_DLL_Freischaltung)
            {
                Interaction.MsgBox("Die Buchungsfunktion ist nicht korrekt freigeschaltet!", MsgBoxStyle.Critical, "CYDENEX");
                return;
            }
            TransactionType transactionType = default(TransactionType);
            try
            {
                D_POS = "A";
                // "Z" books a purchase, "S" a reversal and "G" a credit, with case ignored. Any
                // other code leaves transactionType at default(TransactionType).
                if (Operators.CompareString(str_Art, "Z", TextCompare: true) == 0)
                {
                    transactionType = TransactionType.Purchase;
                }
                else if (Operators.CompareString(str_Art, "S", TextCompare: true) == 0)
                {
                    // A reversal identifies the original booking by the sequence number stored
                    // from that booking or set through SixTIM_TransaktionsSeqNummer.
                    TransactionData transactionData = new TransactionData();
                    D_POS = "B";
                    transactionData.TransSeq = G_TransaktionsSeqNummer;
                    D_POS = "C";
                    six_Terminal.TransactionData = transactionData;
                    D_POS = "D";
                    transactionType = TransactionType.Reversal;
                }
                else if (Operators.CompareString(str_Art, "G", TextCompare: true) == 0)
                {
                    transactionType = TransactionType.Credit;
                }
                D_POS = "E";
                // Amount and currency come from SixTIM_Betrag and SixTIM_Waehrung, which must be
                // set before the call.
                Amount tim_Betrag = new Amount(G_Betrag, G_Waehrung);
                D_POS = "F";
                six_trxResponse = six_Terminal.Transaction(transactionType, tim_Betrag);
                D_POS = "G";
                G_TransaktionsRefNummer = "";
                // Visual Basic string comparison treats null like "", so the field is only copied
                // when the response holds a non-empty value and otherwise stays "".
                if (Operators.CompareString(six_trxResponse.TransactionInformation.TransRef, null, TextCompare: true) != 0)
                {
                    G_TransaktionsRefNummer = six_trxResponse.TransactionInformation.TransRef;
                }
                D_POS = "H1";
                G_TransaktionsSeqNummer = "";
                if (Operators.CompareString(six_trxResponse.TransactionInformation.TransSeq, null, TextCompare: true) != 0)
                {
                    G_TransaktionsSeqNummer = six_trxResponse.TransactionInformation.TransSeq;
                }
                D_POS = "H2";
                G_TransaktionsTrxRefNummer = "";
                if (Operators.CompareString(six_trxResponse.TransactionInformation.SixTrxRefNum, null, TextCompare: true) != 0)
                {
                    G_TransaktionsTrxRefNummer = six_trxResponse.TransactionInformation.SixTrxRefNum;
                }
                // All five slots are cleared first. For a reversal they stay empty because card
                // data is only read for other transaction types.
                for (short index = 1; index <= 5; index++)
                {
                    G_UsedCard[index] = "";
                }
                if (Operators.CompareString(str_Art, "S", TextCompare: true) != 0)
                {
                    D_POS = "H3";
                    G_UsedCard[1] = six_trxResponse.CardData.BrandName;
                    G_UsedCard[2] = six_trxResponse.CardData.TenderName;
                    G_UsedCard[3] = six_trxResponse.CardData.Aid;
                }
                D_POS = "H4";
                // The brand name is mapped to a card category: the two Maestro names give "EC",
                // MasterCard and VISA give "KK", and anything else, including the empty brand
                // after a reversal, gives "--".
                if (Operators.CompareString(Strings.UCase(G_UsedCard[1]), Strings.UCase("Maestro International"), TextCompare: true) == 0)
                {
                    G_KartenTyp = "EC";
                }
                else if (Operators.CompareString(Strings.UCase(G_UsedCard[1]), Strings.UCase("Maestro"), TextCompare: true) == 0)
                {
                    G_KartenTyp = "EC";
                }
                else if (Operators.CompareString(Strings.UCase(G_UsedCard[1]), Strings.UCase("MasterCard"), TextCompare: true) == 0)
                {
                    G_KartenTyp = "KK";
                }
                else if (Operators.CompareString(Strings.UCase(G_UsedCard[1]), Strings.UCase("VISA"), TextCompare: true) == 0)
                {
                    G_KartenTyp = "KK";
                }
                else
                {
                    G_KartenTyp = "--";
                }
                D_POS = "H5";
            }
            catch (TimException timEx)
            {
                ProjectData.SetProjectError(timEx);
                string toBeAdded = "";
                // The hint is added only when a reversal failed at the transaction call (step F)
                // with result code SixmlUnknownReferenceNumber.
                if (Operators.CompareString(D_POS, "F", TextCompare: true) == 0 & Operators.CompareString(str_Art, "S", TextCompare: true) == 0 && Operators.CompareString(timEx.ResultCode.ToString(), "SixmlUnknownReferenceNumber", TextCompare: true) == 0)
                {
                    toBeAdded = " Überprüfen Sie bitte, ob seit der Originalbuchung ein Kassenschnitt durchgeführt wurde!";
                }
                SetExceptionValues_TE(timEx, str_Art + "-Transaktion (" + D_POS + ") war nicht erfolgreich." + toBeAdded);
                ProjectData.ClearProjectError();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                SetExceptionValues_SE(ex, str_Art + "-Transaktion (" + D_POS + ") war nicht erfolgreich.");
                ProjectData.ClearProjectError();
            }
            D_POS = "H6";
            // Any failure during the transaction ends the call here, so the receipt fields keep
            // the "" set by the reset.
            if (GLOBAL_Erg_Code != 0)
            {
                return;
            }
            // A commit is sent only when the terminal settings read at login do not auto-commit.
            // If the login never ran, the flag is false and a commit is attempted.
            if (GLOBAL_Erg_Code == 0 && !G_AutoCommit_Einstellung_aus_Konfig)
            {
                try
                {
                    // A failed commit raises the error code, but the code below still copies the
                    // receipts from the transaction response.
                    six_Terminal.Commit();
                }
                catch (TimException timEx)
                {
                    ProjectData.SetProjectError(timEx);
                    SetExceptionValues_TE(timEx, "Commit war nicht erfolgreich.");
                    ProjectData.ClearProjectError();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    SetExceptionValues_SE(ex, "Commit war nicht erfolgreich.");
                    ProjectData.ClearProjectError();
                }
            }
            // For bookings Beleg1 holds the cardholder receipt and Beleg2 the merchant receipt,
            // the reverse of the activate, deactivate and balance calls.
            SIX_AktualReceipt1 = six_trxResponse.PrintData.CardholderReceipt;
            if (Operators.CompareString(G_HaendlerBeleg, "J", TextCompare: true) == 0)
            {
                SIX_AktualReceipt2 = six_trxResponse.PrintData.MerchantReceipt;
            }
            else
            {
                // Without the "J" option the merchant receipt is still kept when the verification
                // method was Signature or PinSignature. Otherwise Beleg2 stays "".
                if (six_trxResponse.TransactionInformation.Cvm != Cvm.PinSignature && six_trxResponse.TransactionInformation.Cvm != Cvm.Signature)
                {
                    return;
                }
                SIX_AktualReceipt2 = six_trxResponse.PrintData.MerchantReceipt;
            }
        }

        public string SixTIM_KartenTyp
        {
            get
            {
                return G_KartenTyp;
            }
            set
            {
            }
        }

        /// <summary>
        /// The IndexerName attribute exposes this indexer to other languages as SixTIM_UsedCard.
        /// Valid indices are 0 to 5, with data only in 1 to 3 after a non-reversal booking.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("SixTIM_UsedCard")]
        public string this[short i]
        {
            get
            {
                return G_UsedCard[i];
            }
            set
            {
            }
        }

        public string SixTIM_TransaktionsTrxRefNummer
        {
            get
            {
                return G_TransaktionsTrxRefNummer;
            }
            set
            {
            }
        }

        public string SixTIM_TransaktionsSeqNummer
        {
            get
            {
                return G_TransaktionsSeqNummer;
            }
            // Writable so a caller can supply the sequence number of the booking to reverse before
            // calling SixTIM_Buchen with "S".
            set
            {
                G_TransaktionsSeqNummer = value;
            }
        }

        public string SixTIM_TransaktionsRefNummer
        {
            get
            {
                return G_TransaktionsRefNummer;
            }
            set
            {
            }
        }

        /// <summary>
        /// Returns true for null or a value equal to "". When iArt is 2, a value that is empty
        /// after trimming also counts, so "  " is true only with iArt 2.
        /// </summary>
        public bool IschNull(object tmpObj, int iArt)
        {
            bool result = false;
            if (tmpObj == null)
            {
                result = true;
            }
            else if (tmpObj.Equals(""))
            {
                result = true;
            }
            if (iArt == 2 && Operators.CompareString(Strings.Trim(Conversions.ToString(tmpObj)), "", TextCompare: true) == 0)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Builds G_StringTemp from up to three non-empty parts, each as " (text), ". GLOBAL_Erg_TE
        /// holds the caller's text and the result code, and the error sum rises by 1.
        /// </summary>
        public void SetExceptionValues_TE(TimException tex, string txtExceptionText)
        {
            G_StringTemp = "";
            if (!IschNull(tex.ErrorMessage, 1))
            {
                G_StringTemp = G_StringTemp + " (" + tex.ErrorMessage + "), ";
            }
            if (!IschNull(tex.Message, 1))
            {
                G_StringTemp = G_StringTemp + " (" + tex.Message + "), ";
            }
            // AdditionalErrorInfo is converted to text before the check, so only its string form
            // is tested for emptiness.
            if (!IschNull(tex.AdditionalErrorInfo.ToString(), 1))
            {
                G_StringTemp = G_StringTemp + " (" + tex.AdditionalErrorInfo.ToString() + "), ";
            }
            if (!IschNull(G_StringTemp, 1))
            {
                // Drops the final ", ". For example, " (Timeout), " (12 characters) keeps its
                // first 10, giving " (Timeout)".
                G_StringTemp = Strings.Mid(G_StringTemp, 1, checked(Strings.Len(G_StringTemp) - 2));
            }
            GLOBAL_Erg_TE = "Tim-Fehler: " + txtExceptionText + "\r\n" + tex.ResultCode.ToString();
            // Checked arithmetic throws on overflow instead of wrapping. In normal use one call
            // adds at most one error, giving 1 or 2.
            GLOBAL_Erg_Code = checked(GLOBAL_Erg_Code + 1);
        }

        public void SetExceptionValues_SE(Exception sex, string txtExceptionText)
        {
            G_StringTemp = "";
            if (!IschNull(sex.Message, 1))
            {
                G_StringTemp = G_StringTemp + " (" + sex.Message + ")";
            }
            // The full exception text, including its stack trace, goes into GLOBAL_Erg_SE, and the
            // error sum rises by 2, so a code of 2 marks a non-terminal exception.
            GLOBAL_Erg_SE = "System-Fehler: " + txtExceptionText + "\r\n" + sex.ToString();
            GLOBAL_Erg_Code = checked(GLOBAL_Erg_Code + 2);
        }
    }
}
