/*
 * Result record filled by DoReversal: the outcome flags, error text, receipt lines, and card and
 * receipt fields. SetRueckgabe resets it in place for reuse.
 */
using System.Collections.Generic;

namespace ZVT
{
    class Rueckgabe
    {
        public string ERROR { get; set; }
        public List<string> Beleg { get; set; }
        public bool VORGANGSSTATUS { get; set; }
        public bool SENDESTATUS { get; set; }

        public bool CURRENCYCODEOK { get; set; }
        public bool TERMINALIDOK { get; set; }

        public bool BELEGCOMPLETE { get; set; }
        public byte[] CARDTYPE { get; set; }
        public string CARDNAME { get; set; }
        public string BELEGNUMMER_HAENDLER { get; set; }
        public string BELEGNUMMER_KUNDE { get; set; }
        public string BELEGNUMMER_DIAGNOSE { get; set; }
        public string BELEGNUMMER_SELFTEST { get; set; }
        public string BELEGNUMMER_NACHDRUCK { get; set; }
        public string BELEGNUMMER_ENDOFDAY { get; set; }
        public string BELEGNUMMER_DUPLIKAT { get; set; }
        public string BELEGNAME_HAENDLER { get; set; }
        public string BELEGNAME_KUNDE { get; set; }
        public string BELEGNAME_DIAGNOSE { get; set; }
        public string BELEGNAME_SELFTEST { get; set; }
        public string BELEGNAME_NACHDRUCK { get; set; }
        public string BELEGNAME_ENDOFDAY { get; set; }
        public string BELEGNAME_DUPLIKAT { get; set; }
        public bool[] Belege = new bool[] { true, true, true, true, true, true, true };
        /// <summary>
        /// A new instance has empty strings, false flags, an empty Beleg list and a two-byte
        /// CARDTYPE; the BELEGNUMMER_ and BELEGNAME_ strings stay null.
        /// </summary>
        public Rueckgabe()
        {
            ERROR = "";
            VORGANGSSTATUS = false;
            SENDESTATUS = false;
            CURRENCYCODEOK = false;
            TERMINALIDOK = false;
            BELEGCOMPLETE = false;
            Beleg = new List<string>();
            CARDTYPE = new byte[2];
            CARDNAME = "";
        }

        /// <summary>
        /// Clears the object in place: CARDTYPE is zeroed and Beleg emptied rather than replaced,
        /// so references taken from an earlier result see the change. The BELEGNUMMER_ and
        /// BELEGNAME_ strings and the Belege flags are left as they are.
        /// </summary>
        public void SetRueckgabe()
        {
            ERROR = "";
            VORGANGSSTATUS = false;
            SENDESTATUS = false;
            CURRENCYCODEOK = false;
            TERMINALIDOK = false;
            BELEGCOMPLETE = false;
            CARDTYPE[0] = 0;
            CARDTYPE[1] = 0;
            CARDNAME = "";
            Beleg.Clear();
        }
    }
}
