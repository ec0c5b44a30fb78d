// Stand-in for the SIX.TimApi card terminal (a device): it keeps one terminal's state in memory and
// computes every answer from the calls. A call needs a login (or AutoLogin), a transaction an
// activated terminal; sequence and reference numbers count up; the card read is Card, which a test
// may set; Commit books the last transaction (AutoCommit does it at once); Balance prints the
// totals since the last balance and clears them.
using System;
using System.Collections.Generic;
using System.Linq;
using SIX.TimApi.Constants;

namespace SIX.TimApi
{
    public class Terminal
    {
        private class Booking
        {
            public TransactionType Type;
            public Amount Amount;
            public CardData Card;
            public string TransSeq;
            public Booking Original;
            public bool Reversed;
        }

        private readonly TerminalSettings settings;
        private readonly List<Booking> journal = new List<Booking>();
        private readonly List<Booking> sinceBalance = new List<Booking>();
        private Booking pending;
        private bool loggedIn;
        private bool activated;
        private int lastNumber;

        public Terminal(TerminalSettings settings)
        {
            this.settings = settings;
        }

        public static string TimApiVersion
        {
            get { return typeof(Terminal).Assembly.GetName().Version.ToString(); }
        }

        /// <summary>The card the customer presents at the next transaction.</summary>
        public CardData Card { get; set; } = new CardData { BrandName = "Maestro", TenderName = "Maestro", Aid = "A0000000043060" };

        /// <summary>Names the booking that the next reversal takes back.</summary>
        public TransactionData TransactionData { get; set; }

        public void Login()
        {
            loggedIn = true;
        }

        public void Logout()
        {
            NeedLogin();
            loggedIn = false;
            activated = false;
        }

        /// <summary>
        /// Reboot only checks or sets the login in this stub, and no terminal state changes, unlike
        /// the TimApi terminal, which restarts the device.
        /// </summary>
        public void Reboot()
        {
            NeedLogin();
        }

        public ActivateResponse Activate()
        {
            NeedLogin();
            activated = true;
            return new ActivateResponse { PrintData = Receipts("Aktivierung") };
        }

        public DeactivateResponse Deactivate()
        {
            NeedActivation();
            activated = false;
            return new DeactivateResponse { PrintData = Receipts("Deaktivierung") };
        }

        public BalanceResponse Balance()
        {
            NeedActivation();
            var lines = new List<string>();
            foreach (var kind in sinceBalance.GroupBy(b => new { b.Type, b.Amount.Currency }))
            {
                lines.Add(Kind(kind.Key.Type) + ": " + kind.Count() + " x, " + new Amount(kind.Sum(b => b.Amount.Value), kind.Key.Currency));
            }
            if (lines.Count == 0)
            {
                lines.Add("Keine Buchungen");
            }
            sinceBalance.Clear();
            return new BalanceResponse { PrintData = Receipts("Tagesabschluss", lines.ToArray()) };
        }

        public TransactionResponse Transaction(TransactionType type, Amount amount)
        {
            NeedActivation();
            var booking = new Booking { Type = type, Amount = amount, Card = Card };
            if (type == TransactionType.Reversal)
            {
                string transSeq = TransactionData == null ? null : TransactionData.TransSeq;
                booking.Original = journal.FirstOrDefault(b => b.TransSeq == transSeq && b.Type != TransactionType.Reversal && !b.Reversed);
                if (booking.Original == null)
                {
                    throw new TimException(ResultCode.SixmlUnknownReferenceNumber, "Unbekannte Transaktion " + transSeq);
                }
                booking.Amount = booking.Original.Amount;
                booking.Card = booking.Original.Card;
            }
            lastNumber++;
            booking.TransSeq = lastNumber.ToString("D4");
            var information = new TransactionInformation
            {
                TransSeq = booking.TransSeq,
                TransRef = lastNumber.ToString("D6"),
                SixTrxRefNum = lastNumber.ToString("D12"),
                Cvm = type == TransactionType.Reversal ? Cvm.None : booking.Card.Credit ? Cvm.Signature : Cvm.Pin
            };
            pending = booking;
            if (settings.AutoCommit)
            {
                Commit();
            }
            return new TransactionResponse
            {
                TransactionInformation = information,
                CardData = booking.Card,
                PrintData = Receipts(Kind(type), booking.Amount.ToString(), "Karte: " + booking.Card.BrandName + " " + booking.Card.Aid,
                    "Verifikation: " + information.Cvm, "Trx-Seq: " + information.TransSeq + "  Ref: " + information.TransRef)
            };
        }

        public void Commit()
        {
            if (pending == null)
            {
                throw new TimException(ResultCode.ApiNoTransactionToCommit, "Keine Transaktion zum Bestätigen");
            }
            if (pending.Original != null)
            {
                pending.Original.Reversed = true;
            }
            journal.Add(pending);
            sinceBalance.Add(pending);
            pending = null;
        }

        private void NeedLogin()
        {
            if (!loggedIn && !settings.AutoLogin)
            {
                throw new TimException(ResultCode.ApiNotLoggedIn, "Terminal nicht angemeldet");
            }
            loggedIn = true;
        }

        private void NeedActivation()
        {
            NeedLogin();
            if (!activated)
            {
                throw new TimException(ResultCode.ApiNotActivated, "Terminal nicht aktiviert");
            }
        }

        private static string Kind(TransactionType type)
        {
            return type == TransactionType.Purchase ? "Kauf" : type == TransactionType.Reversal ? "Storno" : "Gutschrift";
        }

        private static PrintData Receipts(string title, params string[] lines)
        {
            string text = string.Join("\n", new[] { title, DateTime.Now.ToString("dd.MM.yyyy HH:mm") }.Concat(lines));
            return new PrintData { MerchantReceipt = "Händlerbeleg\n" + text, CardholderReceipt = "Kundenbeleg\n" + text };
        }
    }
}
