/*
 * Opens a TCP connection to a device at a given IP address and port and exchanges raw byte arrays
 * with it, optionally appending each transfer to a text protocol file. The constructor does all
 * setup: it decides whether logging is on, makes sure the protocol file exists, then connects and
 * wraps the network stream in a binary writer and reader. Connection problems are reported through
 * the public ERROR string instead of exceptions. After such a failure the writer and reader stay
 * null, so Send catches the resulting exception and returns false, and Receive returns null.
 * Dispose releases the client, stream, reader, writer and the last protocol writer.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace ZVT
{
    internal class TCPConnection : IDisposable
    {
        private long IPSCHEMA;
        private TcpClient TC;
        private NetworkStream NS;
        private BinaryWriter BW;
        private BinaryReader BR;
        private StreamWriter SW;

        public bool ABORT;
        public string ERROR = "";
        private string NICHTGEFUNDEN = "Das Gerät unter der angegebenen Adresse kann nicht erreicht werden.";
        private string FALSCHESFORMAT = "IP-Adresse hat das falsche Format.";

        private string IP = "192.168.1.133";
        private string PORT = "22000";
        private string SAVEPROTOCOL = @"C:\";
        /// <summary>
        /// Overwritten by the constructor; the value passed there is multiplied by 1000 for the
        /// socket timeouts.
        /// </summary>
        private int TIMEOUT = 45000;
        private bool PROTOKOLLAN = true;
        private bool DISPOSED = false;

        public TCPConnection(string pIP, string pPort, int pTimeout, string pSaveProtocol, string pProtokollAn)
        {

            IP = pIP;
            PORT = pPort;
            TIMEOUT = pTimeout;

            // Any value other than "0", including null, turns logging on.
            if (pProtokollAn == "0")
                PROTOKOLLAN = false;
            else
                PROTOKOLLAN = true;



            if (PROTOKOLLAN)
            {
                // For example "C:\logs" becomes "C:\logs\ZVT_Protocol.txt".
                SAVEPROTOCOL = pSaveProtocol + "\\ZVT_Protocol.txt";

                // An existing file is kept, so later entries are appended to earlier sessions.
                if (!File.Exists(SAVEPROTOCOL))
                {
                    try
                    {
                        using (SW = File.CreateText(SAVEPROTOCOL))
                        {
                            SW.WriteLine("");
                        }
                    }
                    catch (Exception)
                    {
                        // Falls back to the working directory; if this creation fails too, the
                        // exception leaves the constructor.
                        SAVEPROTOCOL = Environment.CurrentDirectory + "\\ZVT_Protocol.txt";
                        using (SW = File.CreateText(SAVEPROTOCOL))
                        {
                            SW.WriteLine("");
                        }
                    }
                }
            }


            // Only a literal IP address passes here; host names get the format error.
            if (IPAddress.TryParse(IP, out IPAddress pIPAdress))
            {
                try
                {
                    // This constructor connects immediately; a non-numeric port also throws inside
                    // this try and is reported as unreachable.
                    TC = new TcpClient(IP, int.Parse(PORT));
                    // TcpClient timeouts are in milliseconds, so a value of 45 gives 45000 ms.
                    TC.ReceiveTimeout = TIMEOUT * 1000;
                    TC.SendTimeout = TIMEOUT * 1000;
                }
                catch (Exception)
                {
                    ERROR = NICHTGEFUNDEN;
                    return;
                }
                NS = TC.GetStream();
                BW = new BinaryWriter(NS);
                BR = new BinaryReader(NS);
            }
            else
                ERROR = FALSCHESFORMAT;
        }

        public bool Send(byte[] pSendData)
        {
            try
            {
                BW.Write(pSendData);
                if (PROTOKOLLAN)
                {
                    string s = "";

                    // Bytes {6, 1} become " 6 1", decimal values each preceded by a space.
                    foreach (var v in pSendData)
                    {
                        s = s + " " + v.ToString();
                    }

                    var t = DateTime.Now;
                    // A protocol that can't be written, e.g. while another program holds it,
                    // doesn't turn the bytes already sent into a failure.
                    try
                    {
                        using (SW = File.AppendText(SAVEPROTOCOL))
                        {
                            SW.WriteLine(t.ToString() + " sent:     " + s);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public byte[] Receive(int pCount)
        {
            byte[] inData;
            try
            {
                // Blocks until pCount bytes arrive; if the stream ends first, the returned array
                // is shorter, and a timeout ends up in the catch and returns null.
                inData = BR.ReadBytes(pCount);

                if (PROTOKOLLAN)
                {
                    string s = "";

                    foreach (var v in inData)
                    {
                        s = s + " " + v.ToString();
                    }

                    var t = DateTime.Now;
                    // Nor does it lose the bytes already taken from the socket.
                    try
                    {
                        using (SW = File.AppendText(SAVEPROTOCOL))
                        {
                            SW.WriteLine(t.ToString() + " received: " + s);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
            return inData;
        }

        #region Dispose
        ~TCPConnection()
        {
            // Der Destruktor ruft die Bereinigungsroutinen für nicht verwaltete Ressourcen auf.
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);

            // Anweisen der Garbage Collection, den Destruktor (sofern vorhanden) zu entfernen.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The finalizer passes false, so only an explicit Dispose releases the network and file
        /// objects; DISPOSED makes repeated calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!DISPOSED)
            {
                if (disposing)
                {
                    TC?.Dispose();
                    NS?.Dispose();
                    BW?.Dispose();
                    BR?.Dispose();
                    SW?.Dispose();
                }
                DISPOSED = true;
            }
        }
        #endregion
    }
}
