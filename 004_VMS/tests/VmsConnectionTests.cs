/*
 * Tests VMS_CONNECTION against a VoucherService on a free loopback port. The service is started in
 * the constructor with the token TOKEN and one card, 1234 with 50.00 CHF, and stopped in Dispose.
 * xUnit makes a new instance for each test, so every test starts from that balance. Results read
 * True or False, a semicolon and the message, and a rejected password gives null.
 */
using System;
using System.Net;
using System.Net.Sockets;
using VmsServer;
using Xunit;

namespace VMS.Tests
{
    public class VmsConnectionTests : IDisposable
    {
        private readonly int port = FreePort();
        private readonly VoucherService service;
        private readonly VMS_CONNECTION vms;

        public VmsConnectionTests()
        {
            service = new VoucherService(port, "TOKEN", new[] { "1234=50.00:CHF" });
            service.Start();
            vms = new VMS_CONNECTION
            {
                URL = "http://127.0.0.1:" + port + "/api/pos/",
                BEARERTOKEN = "TOKEN",
                PASSWORT = "YOUR_PASSWORD",
                CARDNUMBER = "1234",
                AMOUNT = "10.50"
            };
        }

        public void Dispose()
        {
            service.Stop();
        }

        private static int FreePort()
        {
            // Port 0 lets the system pick a free port, which is released again so the service can
            // bind it.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void InquireGivesTheBalance()
        {
            Assert.Equal("True;Guthaben: 50.00 CHF", vms.Inquire());
        }

        [Fact]
        public void TopupAddsTheAmount()
        {
            // 50.00 plus 10.50 gives 60.50, and the next Inquire sees the new balance.
            Assert.Equal("True;Neues Guthaben: 60.50 CHF", vms.Topup());
            Assert.Equal("True;Guthaben: 60.50 CHF", vms.Inquire());
        }

        [Fact]
        public void RefusalsOfTheServiceReadFalse()
        {
            // The card is held in CHF, so the service refuses a top-up in EUR.
            vms.CURRENCY = "EUR";
            Assert.Equal("False;Falsche Währung: EUR, die Karte führt CHF.", vms.Topup());
            vms.CARDNUMBER = "999";
            Assert.Equal("False;Karte 999 unbekannt.", vms.Inquire());
            vms.BEARERTOKEN = "FALSCH";
            Assert.Equal("False;Nicht berechtigt.", vms.Inquire());
        }

        [Fact]
        public void WrongPasswordGivesNullAndNoReplyANetworkError()
        {
            vms.PASSWORT = "falsch";
            Assert.Null(vms.Inquire());
            Assert.Null(vms.Topup());

            vms.PASSWORT = "YOUR_PASSWORD";
            // A fresh free port where nothing listens, so no reply arrives.
            vms.URL = "http://127.0.0.1:" + FreePort() + "/api/pos/";
            Assert.Equal("False;Möglicher Netzerwerkfehler.", vms.Inquire());
            Assert.Equal("False;Möglicher Netzerwerkfehler.", vms.Topup());

            // An error page that is no JSON, here the listener's own for a path it doesn't serve.
            vms.URL = "http://127.0.0.1:" + port + "/api/kasse/";
            Assert.Equal("False;Möglicher Netzerwerkfehler.", vms.Inquire());
            Assert.Equal("False;Möglicher Netzerwerkfehler.", vms.Topup());
        }
    }
}
