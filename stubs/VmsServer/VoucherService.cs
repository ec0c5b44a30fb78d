// Stand-in for the voucher REST service that VMS_CONNECTION calls (the real one can't be had):
// an HttpListener on 127.0.0.1 with only GET {URL}inquire/{card} and POST {URL}topup/{card}
// ({amount, currency}), each answering {valid, message}. It keeps the cards' balances in memory.
// Start: VmsServer.exe <port> <bearer token> <card>=<balance>:<currency> ...
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace VmsServer
{
    public class VoucherService
    {
        private class Card
        {
            public decimal Balance;
            public string Currency;
        }

        private readonly HttpListener listener = new HttpListener();
        private readonly string token;
        private readonly Dictionary<string, Card> cards = new Dictionary<string, Card>();

        /// <summary>cards: "number=balance:currency", e.g. "1234=50.00:CHF".</summary>
        public VoucherService(int port, string token, IEnumerable<string> cards)
        {
            this.token = token;
            foreach (string card in cards)
            {
                string[] parts = card.Split('=', ':');
                this.cards[parts[0]] = new Card { Balance = decimal.Parse(parts[1], CultureInfo.InvariantCulture), Currency = parts[2] };
            }
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/api/pos/");
        }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Close();
        }

        public static void Main(string[] args)
        {
            new VoucherService(int.Parse(args[0]), args[1], args.Skip(2)).Start();
            Console.WriteLine("Voucher service stand-in on http://127.0.0.1:" + args[0] + "/api/pos/");
            Thread.Sleep(Timeout.Infinite);
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                int status = 200;
                string message;
                bool valid = false;
                lock (cards)
                {
                    message = Answer(context.Request, ref status, ref valid);
                }
                byte[] body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { valid, message }));
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/json";
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        private string Answer(HttpListenerRequest request, ref int status, ref bool valid)
        {
            if (request.Headers["Authorization"] != "Bearer " + token)
            {
                status = 401;
                return "Nicht berechtigt.";
            }
            string[] path = request.Url.AbsolutePath.Substring("/api/pos/".Length).Split('/');
            string action = request.HttpMethod + " " + path[0];
            if (path.Length != 2 || (action != "GET inquire" && action != "POST topup"))
            {
                status = 404;
                return "Unbekannte Anfrage.";
            }
            Card card;
            if (!cards.TryGetValue(path[1], out card))
            {
                return "Karte " + path[1] + " unbekannt.";
            }
            if (action == "POST topup")
            {
                JObject topup;
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                {
                    topup = JObject.Parse(reader.ReadToEnd());
                }
                decimal amount;
                if (!decimal.TryParse((string)topup["amount"], NumberStyles.Number, CultureInfo.InvariantCulture, out amount) || amount <= 0)
                {
                    return "Ungültiger Betrag: " + topup["amount"];
                }
                if ((string)topup["currency"] != card.Currency)
                {
                    return "Falsche Währung: " + topup["currency"] + ", die Karte führt " + card.Currency + ".";
                }
                card.Balance += amount;
                valid = true;
                return "Neues Guthaben: " + Balance(card);
            }
            valid = true;
            return "Guthaben: " + Balance(card);
        }

        private static string Balance(Card card)
        {
            return card.Balance.ToString("0.00", CultureInfo.InvariantCulture) + " " + card.Currency;
        }
    }
}
