/*
 * Runs every operation of the ZVT class once against a terminal on 127.0.0.1. It writes ZVT.json
 * with the address, the port from the first argument or 22000, a 5 s timeout and a new timestamped
 * folder under the temp directory for receipts and protocol, then points the ZVT object at that
 * file. Registration comes first, each result is printed, and the receipt number of the
 * authorization is reused for the reversal.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using Newtonsoft.Json;

namespace ZvtExample
{
    /// <summary>
    /// Every operation of the ZVT class against the terminal on 127.0.0.1 (argument: its port,
    /// default 22000). Receipts and ZVT_Protocol.txt go to a new folder under the temp directory.
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            // The German culture of the POS that the library was written for.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            string folder = Path.Combine(Path.GetTempPath(), "zvt-example-" + DateTime.Now.ToString("yyyyMMdd-HHmmss"));
            Directory.CreateDirectory(folder);
            string settings = Path.Combine(folder, "ZVT.json");
            File.WriteAllText(settings, JsonConvert.SerializeObject(new
            {
                IpAdresseTerminal = "127.0.0.1",
                Port = args.Length > 0 ? args[0] : "22000",
                Timeout = "5",
                SpeicherortBelege = folder + Path.DirectorySeparatorChar,
                SpeicherortProtokoll = folder
            }, Formatting.Indented));
            Console.WriteLine("Belege und Protokoll: " + folder);

            var zvt = new ZVT.ZVT { E_SPEICHERORTJSON = settings, E_PASSWD_DLL = "8Hobbits=1Hobbyte" };
            Console.WriteLine("Registration:  " + zvt.Registration());
            // Amounts are cents given as text: 1250 appears on the receipt as 12,50.
            zvt.E_AMOUNT = "1250";
            string authorization = zvt.Authorization();
            Console.WriteLine("Authorization: " + authorization);
            Console.WriteLine("RepeatReceipt: " + zvt.RepeatReceipt());
            // The receipt number is the last field of the result, so for a result ending in ;0001
            // the reversal gets 0001.
            zvt.E_RECEIPTNUMBER = authorization.Substring(authorization.LastIndexOf(';') + 1);
            Console.WriteLine("Reversal " + zvt.E_RECEIPTNUMBER + ": " + zvt.Reversal());
            zvt.E_AMOUNT = "500";
            Console.WriteLine("Refund:        " + zvt.Refund());
            Console.WriteLine("Diagnosis:     " + zvt.Diagnosis());
            // The reprint range runs from receipt number 0001 to 0003.
            zvt.E_REPRINTFROM = "0001";
            zvt.E_REPRINTTO = "0003";
            Console.WriteLine("Reprint:       " + zvt.Reprint());
            Console.WriteLine("EndOfDay:      " + zvt.EndOfDay());
            Console.WriteLine("LogOut:        " + zvt.LogOut());
            Console.WriteLine("GetVersion:    " + zvt.GetVersion());
        }
    }
}
