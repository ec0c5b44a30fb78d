using System;
using VMS;

namespace VmsExample
{
    /// <summary>
    /// Inquire, Topup, Inquire and Inquire for an unknown card against the voucher service.
    /// Arguments: port, bearer token, card number (defaults: 8090, TESTTOKEN, 1234567890).
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            var vms = new VMS_CONNECTION
            {
                URL = "http://127.0.0.1:" + (args.Length > 0 ? args[0] : "8090") + "/api/pos/",
                BEARERTOKEN = args.Length > 1 ? args[1] : "TESTTOKEN",
                PASSWORT = "YOUR_PASSWORD",
                CARDNUMBER = args.Length > 2 ? args[2] : "1234567890",
                AMOUNT = "10.00"
            };
            Console.WriteLine("Inquire: " + vms.Inquire());
            Console.WriteLine("Topup " + vms.AMOUNT + ": " + vms.Topup());
            Console.WriteLine("Inquire: " + vms.Inquire());
            vms.CARDNUMBER = "999";
            Console.WriteLine("Inquire 999: " + vms.Inquire());
        }
    }
}
