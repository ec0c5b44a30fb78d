/*
 * Sends a fixed three-byte message over the given TCPConnection, reads a three-byte reply, and
 * reports the send status and whether the reply exactly matched OK.
 */
using System.Linq;

namespace ZVT
{
    internal class LogOut
    {
        byte[] OK = new byte[3] { 0x80, 0x00, 0x00 };
        /// <summary>
        /// Reused field: every call returns this same object.
        /// </summary>
        private Rueckgabe rueck = new Rueckgabe();

        public Rueckgabe DoLogOut(TCPConnection pTCP)
        {
            rueck.SetRueckgabe();

            byte[] _SendData = new byte[] { 0x06, 0x02, 0x00 };

            rueck.SENDESTATUS = pTCP.Send(_SendData);

            byte[] _EmpfangsArray;

            if ((_EmpfangsArray = pTCP.Receive(3)) != null)
            {
                rueck.VORGANGSSTATUS = _EmpfangsArray.SequenceEqual(OK);
                return rueck;
            }
            else
            {
                rueck.VORGANGSSTATUS = false;
                return rueck;
            }
        }
    }
}
