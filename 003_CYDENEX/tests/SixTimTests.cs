/*
 * Tests SIXTIM_FENBENIX against the SIX.TimApi Terminal, calling it in the order a POS does. Ready
 * runs Init, sets AutoCommit, then Login and Activate; Buchen sets the unlock flag, the amount in
 * cents and optionally a card before booking. Each call stores its outcome in SixTIM_Resultat_Code
 * (here 0 for success, 1 for a terminal error, 2 for a system error), together with the TE and SE
 * texts and up to two receipts, and the next call overwrites them. Bookings stay on the object, so
 * Balance, reversals and sequence numbers depend on what the same test booked before.
 */
using System.Linq;
using System.Windows.Forms;
using CYDENEX;
using SIX.TimApi;
using Xunit;

namespace CYDENEX.Tests
{
    public class SixTimTests
    {
        /// <summary>Init, Login and Activate as a POS does before it books.</summary>
        private static SIXTIM_FENBENIX Ready(bool autoCommit = false, string haendlerBeleg = "N")
        {
            var six = new SIXTIM_FENBENIX { SixTIM_Waehrung = "CHF", SixTIM_HaendlerBeleg = haendlerBeleg };
            six.SixTIM_Init();
            // AutoCommit is changed between Init and Login, so it applies to the bookings of the
            // session that follows.
            six.six_TermSettings.AutoCommit = autoCommit;
            six.SixTIM_Login();
            six.SixTIM_Activate();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            return six;
        }

        /// <summary>Books behind the unlock, which the test sets itself.</summary>
        private static void Buchen(SIXTIM_FENBENIX six, string art, int betrag, CardData card = null)
        {
            // Without this flag a booking shows a message and books nothing, as
            // LockedBookingShowsAMessageAndBooksNothing checks.
            six.G_DLL_Freischaltung = true;
            six.SixTIM_Betrag = betrag;
            if (card != null)
            {
                // Without a card, the terminal's default card is used, which the purchase test
                // reads back by index.
                six.six_Terminal.Card = card;
            }
            six.SixTIM_Buchen(art);
        }

        [Fact]
        public void InitLoginLogoutAndACallBeforeInit()
        {
            var six = new SIXTIM_FENBENIX();
            six.SixTIM_Login();
            Assert.Equal(2, six.SixTIM_Resultat_Code);
            // Before Init even Login is a system error, code 2, with its text in SE.
            Assert.StartsWith("System-Fehler: Login (A) war nicht erfolgreich.", six.SixTIM_Resultat_SE);

            six.SixTIM_Init();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            six.SixTIM_Login();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            six.SixTIM_Reboot();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            six.SixTIM_Logout();
            Assert.Equal(0, six.SixTIM_Resultat_Code);

            // Logged out, the terminal refuses: a TIM error, and the next call resets the result.
            six.SixTIM_Activate();
            Assert.Equal(1, six.SixTIM_Resultat_Code);
            Assert.Equal("Tim-Fehler: Aktivierung war nicht erfolgreich.\r\nApiNotLoggedIn", six.SixTIM_Resultat_TE);
            six.SixTIM_Login();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.Equal("", six.SixTIM_Resultat_TE);
        }

        [Fact]
        public void ActivateAndDeactivateGiveTheCardholderReceiptOnlyWithJ()
        {
            // The lowercase j counts as J: activation puts the merchant receipt in Beleg1 and the
            // customer's in Beleg2.
            var six = Ready(haendlerBeleg: "j");
            Assert.StartsWith("Händlerbeleg\nAktivierung", six.SixTIM_Beleg1);
            Assert.StartsWith("Kundenbeleg\nAktivierung", six.SixTIM_Beleg2);

            six.SixTIM_HaendlerBeleg = "N";
            // With N the Deactivate receipt still goes to Beleg1, and Beleg2 is empty.
            six.SixTIM_Deactivate();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.StartsWith("Händlerbeleg\nDeaktivierung", six.SixTIM_Beleg1);
            Assert.Equal("", six.SixTIM_Beleg2);
        }

        [Fact]
        public void BalancePrintsTheTotalsSinceTheLastBalance()
        {
            var six = Ready();
            Buchen(six, "Z", 1250);
            Buchen(six, "Z", 250);

            // The two purchases of 1250 and 250 cents add up to 1500, printed as 2 x, 15.00 CHF;
            // the second Balance finds the totals cleared by the first.
            six.SixTIM_Balance();
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.Contains("Kauf: 2 x, 15.00 CHF", six.SixTIM_Beleg1);
            six.SixTIM_Balance();
            Assert.Contains("Keine Buchungen", six.SixTIM_Beleg1);
        }

        [Fact]
        public void PurchaseGivesCardDataNumbersAndReceipts()
        {
            var six = Ready();
            Buchen(six, "Z", 1250);

            Assert.Equal(0, six.SixTIM_Resultat_Code);
            // Indexes 1 and 2 give the brand and tender name of the default card, and index 3
            // gives its AID.
            Assert.Equal(new[] { "Maestro", "Maestro", "A0000000043060" }, new short[] { 1, 2, 3 }.Select(i => six[i]));
            Assert.Equal("EC", six.SixTIM_KartenTyp);
            // The numbers of the first booking are zero-padded to 4, 6 and 12 digits.
            Assert.Equal("0001", six.SixTIM_TransaktionsSeqNummer);
            Assert.Equal("000001", six.SixTIM_TransaktionsRefNummer);
            Assert.Equal("000000000001", six.SixTIM_TransaktionsTrxRefNummer);
            Assert.StartsWith("Kundenbeleg\nKauf", six.SixTIM_Beleg1);
            Assert.Contains("12.50 CHF", six.SixTIM_Beleg1);
            // PIN and no "J": no merchant receipt.
            Assert.Equal("", six.SixTIM_Beleg2);
        }

        [Theory]
        [InlineData("VISA", "KK")]
        [InlineData("MasterCard", "KK")]
        [InlineData("Maestro International", "EC")]
        [InlineData("American Express", "--")]
        public void CardTypeFollowsTheBrand(string brand, string kartenTyp)
        {
            var six = Ready();
            // Credit is true only for the KK rows; a brand in neither group gets --.
            Buchen(six, "Z", 500, new CardData { BrandName = brand, TenderName = brand, Aid = "A0", Credit = kartenTyp == "KK" });
            Assert.Equal(kartenTyp, six.SixTIM_KartenTyp);
        }

        [Fact]
        public void SignatureGivesTheMerchantReceiptWithoutJ()
        {
            var six = Ready();
            // A G booking with a signature card gives the merchant receipt in Beleg2 even though
            // HaendlerBeleg is N.
            Buchen(six, "G", 700, new CardData { BrandName = "VISA", TenderName = "Visa", Aid = "A0000000031010", Credit = true });

            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.StartsWith("Kundenbeleg\nGutschrift", six.SixTIM_Beleg1);
            Assert.StartsWith("Händlerbeleg\nGutschrift", six.SixTIM_Beleg2);
        }

        [Fact]
        public void ReversalTakesBackTheLastBookingOnce()
        {
            var six = Ready();
            Buchen(six, "Z", 1250);
            // An S booking reverses the last booking and gets the next sequence number, 0002.
            Buchen(six, "S", 1250);
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.Equal("0002", six.SixTIM_TransaktionsSeqNummer);
            Assert.StartsWith("Kundenbeleg\nStorno", six.SixTIM_Beleg1);

            // Pointing the sequence number back at the already reversed 0001 makes a second
            // reversal fail with code 1, the reference error at the end of TE, and no receipt.
            six.SixTIM_TransaktionsSeqNummer = "0001";
            Buchen(six, "S", 1250);
            Assert.Equal(1, six.SixTIM_Resultat_Code);
            Assert.Contains("S-Transaktion (F) war nicht erfolgreich. Überprüfen Sie bitte, ob seit der Originalbuchung ein Kassenschnitt durchgeführt wurde!", six.SixTIM_Resultat_TE);
            Assert.EndsWith("SixmlUnknownReferenceNumber", six.SixTIM_Resultat_TE);
            Assert.Equal("", six.SixTIM_Beleg1);
        }

        [Fact]
        public void CommitOnlyWithoutAutoCommit()
        {
            // With auto-commit the terminal has nothing left to commit: a Commit would fail.
            var six = Ready(autoCommit: true);
            // Code 0 here shows that nothing was left to commit after the auto-committed booking.
            Buchen(six, "Z", 300);
            Assert.Equal(0, six.SixTIM_Resultat_Code);

            // Without it, only the Commit books the purchase, so that it can be reversed.
            six = Ready(autoCommit: false);
            Buchen(six, "Z", 300);
            Buchen(six, "S", 300);
            Assert.Equal(0, six.SixTIM_Resultat_Code);
        }

        [Fact]
        public void LockedBookingShowsAMessageAndBooksNothing()
        {
            var six = Ready();
            int meldungen = 0;
            // A Windows Forms timer ticks on the UI thread while the message is shown, counting
            // and closing every open form every 100 ms; ToList copies the list because Close
            // changes it.
            using (var schliesser = new Timer { Interval = 100 })
            {
                schliesser.Tick += (s, e) =>
                {
                    foreach (Form meldung in Application.OpenForms.Cast<Form>().ToList())
                    {
                        meldungen++;
                        meldung.Close();
                    }
                };
                schliesser.Start();
                // A wrong unlock string turns the flag off, so SixTIM_Freischaltung reads False
                // afterwards.
                six.SixTIM_Freischaltung = "falsch";
                six.SixTIM_Betrag = 100;
                six.SixTIM_Buchen("Z");
            }

            // Exactly one message, result code 0, no sequence number and no bookings in the
            // balance: nothing was booked.
            Assert.Equal(1, meldungen);
            Assert.Equal("False", six.SixTIM_Freischaltung);
            Assert.Equal(0, six.SixTIM_Resultat_Code);
            Assert.Null(six.SixTIM_TransaktionsSeqNummer);
            six.SixTIM_Balance();
            Assert.Contains("Keine Buchungen", six.SixTIM_Beleg1);
        }

        [Fact]
        public void IschNullCountsWhitespaceOnlyInMode2()
        {
            var six = new SIXTIM_FENBENIX();
            // Mode 1 treats only null and the empty string as empty; mode 2 also counts
            // whitespace.
            Assert.True(six.IschNull(null, 1));
            Assert.True(six.IschNull("", 1));
            Assert.False(six.IschNull("  ", 1));
            Assert.True(six.IschNull("  ", 2));
        }

        [Fact]
        public void DllVersionNamesTimApiAndCydenex()
        {
            // The text joins TimAPI V and the library's version with /CydeNex V and the version of
            // the assembly holding SIXTIM_FENBENIX.
            Assert.Equal("TimAPI V" + Terminal.TimApiVersion + "/CydeNex V" + typeof(SIXTIM_FENBENIX).Assembly.GetName().Version, new SIXTIM_FENBENIX().SixTIM_DLLVersion);
        }
    }
}
