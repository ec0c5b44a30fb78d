/*
 * Takes a Rueckgabe whose Beleg holds the terminal's printed lines and finds the first line of
 * each receipt marker. It then cuts Beleg into one list per receipt kind, held in the instance
 * fields. Customer and merchant parts are split against each other by marker position, while
 * diagnosis, self-test, reprint, end-of-day and duplicate parts each run from their own marker to
 * the end of Beleg. Each non-empty list loses its blank edges and is written under Speicherort,
 * named from its TA-Nr line or from the date and time. Its name, its number and a success flag in
 * Belege are stored back on the same Rueckgabe, which Print returns. The lists and the cursor i
 * are fields, so concurrent Print calls on one instance would share them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Linq.Expressions;
using System.Text;

namespace ZVT
{
    /// <summary>
    /// Splits the terminal's printed lines in Rueckgabe.Beleg into one list per receipt kind, trims
    /// each list and writes the non-empty ones as Windows-1252 ".fenbenix" files under Speicherort.
    /// </summary>
    class PrintToFile
    {
        /// <summary>
        /// One list per receipt kind. Print clears them and then replaces each found kind with a
        /// fresh slice of Beleg, so between calls they hold the last call's result.
        /// </summary>
        private List<string> Kunde = new List<string>();
        private List<string> Haendler = new List<string>();
        private List<string> Diagnosis = new List<string>();
        private List<string> SelfTest = new List<string>();
        private List<string> Nachdruck = new List<string>();
        private List<string> EndOfDay = new List<string>();
        private List<string> Duplikat = new List<string>();
        /// <summary>
        /// Shared cursor for every trimming loop in Print. Each loop sets it before use, so no
        /// value carries over between kinds.
        /// </summary>
        private int i;

        /// <summary>
        /// Print resets this to an empty string at its start, and GetDateiname returns whatever it
        /// holds at the time of the call.
        /// </summary>
        private string DATEINAME = "";
        public string GetDateiname()
        {
            return DATEINAME;
        }

        public Rueckgabe Print(Rueckgabe rueck, string Speicherort)
        {
            bool HaendlerGefunden = false;

            bool KundeGefunden = false;

            bool DiaGefunden = false;

            bool SelfGefunden = false;

            bool NachdruckGefunden = false;

            bool EodGefunden = false;

            bool DuplikatGefunden = false;

            #region VariablenBelegIndex
            DATEINAME = "";
            int IndexHaendler = 0;
            try
            {
                // First throws when no line contains the marker, and the catch turns that into
                // "not found" while IndexHaendler stays 0. Each marker search below follows the same
                // pattern.
                IndexHaendler = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("H-Ä-N-D-L-E-R-B-E-L-E-G")).Select(x => x.Index).First();
                HaendlerGefunden = true;
            }
            catch (Exception ex)
            {
                HaendlerGefunden = false;
            }

            int IndexDuplikat = 0;

            try
            {
                // This search runs after the Händler search. A duplicate therefore clears
                // HaendlerGefunden, but IndexHaendler keeps its value and still steers the Kunde
                // split below.
                IndexDuplikat = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("D-U-P-L-I-K-A-T")).Select(x => x.Index).First();
                DuplikatGefunden = true;
                // Wenn das Druckbild ("Duplikat") gefunden wird ist der Beleg für den Händler in der Rückgabe
                HaendlerGefunden = false;
            }
            catch (Exception ex)
            {
                DuplikatGefunden = false;
            }

            int IndexKunde = 0;
            try
            {
                IndexKunde = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("-K-U-N-D-E-N-B-E-L-E-G-")).Select(x => x.Index).First();
                KundeGefunden = true;
            }
            catch (Exception ex)
            {
                KundeGefunden = false;
            }

            int IndexDiagnose = 0;
            try
            {
                // Matches the first line that contains the plain word anywhere. Any receipt with
                // "Diagnose" in its text therefore also yields a diagnosis list starting at that
                // line.
                IndexDiagnose = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("Diagnose")).Select(x => x.Index).First();
                DiaGefunden = true;
            }
            catch (Exception ex)
            {
                DiaGefunden = false;
            }

            int IndexSelfTest = 0;
            try
            {
                IndexSelfTest = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("Systemdaten - Info")).Select(x => x.Index).First();
                SelfGefunden = true;
            }
            catch (Exception ex)
            {
                SelfGefunden = false;
            }

            int IndexNachdruck = 0;
            try
            {
                IndexNachdruck = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("U-M-S-A-T-Z")).Select(x => x.Index).First();
                NachdruckGefunden = true;
            }
            catch (Exception ex)
            {
                NachdruckGefunden = false;
            }

            int IndexEndOfDay = 0;
            try
            {
                // Like "Diagnose", this is a substring match, so the first line containing
                // "Kassen-" starts the end-of-day list, whatever receipt it belongs to.
                IndexEndOfDay = rueck.Beleg.Select((s, i) => new { Str = s, Index = i }).Where(x => x.Str.Contains("Kassen-")).Select(x => x.Index).First();
                EodGefunden = true;
            }
            catch (Exception ex)
            {
                EodGefunden = false;
            }

            // Clearing matters for kinds not found in this call. Their lists are not reassigned
            // below, so without it they would keep the previous call's lines and be written again.
            Kunde.Clear();
            Haendler.Clear();
            Diagnosis.Clear();
            SelfTest.Clear();
            Nachdruck.Clear();
            EndOfDay.Clear();
            Duplikat.Clear();
            #endregion
            if (IndexKunde < IndexHaendler)
            {
                if (KundeGefunden)
                {
                    Kunde = rueck.Beleg.Take(IndexHaendler).ToList();
                }
                if (HaendlerGefunden)
                {
                    Haendler = rueck.Beleg.Skip(IndexHaendler).ToList();
                }
            }
            else if (IndexKunde > IndexHaendler)
            {
                if (KundeGefunden)
                {
                    Kunde = rueck.Beleg.Skip(IndexKunde).ToList();
                }
                if (HaendlerGefunden)
                {
                    Haendler = rueck.Beleg.Take(IndexKunde).ToList();
                }
            }
            if (DiaGefunden)
            {
                Diagnosis = rueck.Beleg.Skip(IndexDiagnose).ToList();
            }
            if (SelfGefunden)
            {
                SelfTest = rueck.Beleg.Skip(IndexSelfTest).ToList();
            }
            if (NachdruckGefunden)
            {
                Nachdruck = rueck.Beleg.Skip(IndexNachdruck).ToList();
            }
            if (EodGefunden)
            {
                EndOfDay = rueck.Beleg.Skip(IndexEndOfDay).ToList();
            }
            if (DuplikatGefunden)
            {
                Duplikat = rueck.Beleg.Skip(IndexDuplikat).ToList();
            }

            // The short date and time strings depend on the current culture. Dots, slashes and
            // colons are removed, so a date with slashes names no subfolder; a culture using other
            // separators keeps them in the file name. DateTime.Now is read twice, so the date and
            // the time can straddle midnight.
            var FileNameDate = DateTime.Now.ToShortDateString().Replace(".", "").Replace("/", "");
            var FileNameTime = DateTime.Now.ToShortTimeString().Replace(":", "");

            // On .NET Core, code page 1252 is only available after this provider is registered;
            // without it, GetEncoding(1252) throws NotSupportedException. Registering again on
            // later calls is allowed.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            var Codepage = Encoding.GetEncoding(1252);
            
            // Leading lines are dropped only while they are empty. The list must keep at least one
            // non-empty line, since an all-empty list is emptied here and the next index read
            // throws outside any try, so the exception leaves Print.
            if (Haendler.Count() != 0)
            {
                i = 0;
                while (Haendler[i].Equals(string.Empty))
                {
                    Haendler.RemoveAt(i);
                }
                i = Haendler.Count() - 1;
                // Trailing lines are dropped when empty or equal to "ü". If every remaining line
                // is one of these, i falls below zero and the index read throws, again outside the
                // try.
                while (Haendler[i].Equals(string.Empty) || Haendler[i].Equals("ü"))
                {
                    Haendler.RemoveAt(i--);
                }
                try
                {
                    // Find returns the first line containing "TA-Nr", or null if there is none,
                    // which selects the dated file name below.
                    rueck.BELEGNUMMER_HAENDLER = Haendler.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_HAENDLER != null && rueck.BELEGNUMMER_HAENDLER != "")
                    {
                        // The line "TA-Nr 000123 BNr 0045" loses both labels and all spaces,
                        // giving the file name "H0001230045.fenbenix". The other receipts use the
                        // letters K, D, N, E and R the same way.
                        rueck.BELEGNAME_HAENDLER = "H" + rueck.BELEGNUMMER_HAENDLER.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        // The name is appended to Speicherort by plain concatenation, so
                        // Speicherort must end with a directory separator. WriteAllLines replaces
                        // an existing file of the same name, so a repeated TA-Nr and BNr pair
                        // overwrites the earlier receipt.
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_HAENDLER, Haendler, Codepage);
                    }
                    else
                    {
                        // Two remark receipts of the same kind whose date and time strings match
                        // get the same name, and the later write replaces the earlier file.
                        rueck.BELEGNAME_HAENDLER = "H-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_HAENDLER, Haendler, Codepage);
                    }
                    try
                    {
                        // For "TA-Nr 000123 BNr 0045" this yields "0045". A line without BNr makes
                        // IndexOf return -1, and Substring(-1) throws into the catch; a null
                        // number throws there as well.
                        rueck.BELEGNUMMER_HAENDLER = rueck.BELEGNUMMER_HAENDLER.Substring(rueck.BELEGNUMMER_HAENDLER.IndexOf("BNr")).Replace("BNr ", "");
                    }
                    catch (Exception ex)
                    {
                        // Keeps the TA-Nr digits, e.g. "000123". Without a TA-Nr line the number
                        // stays null, and the written file still counts in Belege[0].
                        rueck.BELEGNUMMER_HAENDLER = rueck.BELEGNUMMER_HAENDLER?.Replace("TA-Nr", "").Replace(" ", "");
                    }
                    // Reached only after the write returned. An exception from naming or writing
                    // goes to the outer catch and marks this kind as failed. Belege must hold at
                    // least seven entries, since indexes 0 to 6 are set, even inside the catches.
                    rueck.Belege[0] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[0] = false;
                }

            }
            // The customer receipt follows the merchant steps, with prefix K and flag index 1.
            if (Kunde.Count() != 0)
            {
                i = 0;
                while (Kunde[i].Equals(string.Empty))
                {
                    Kunde.RemoveAt(i);
                }
                i = Kunde.Count() - 1;
                while (Kunde[i].Equals(string.Empty) || Kunde[i].Equals("ü"))
                {
                    Kunde.RemoveAt(i--);
                }
                try
                {
                    rueck.BELEGNUMMER_KUNDE = Kunde.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_KUNDE != null && rueck.BELEGNUMMER_KUNDE != "")
                    {
                        rueck.BELEGNAME_KUNDE = "K" + rueck.BELEGNUMMER_KUNDE.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_KUNDE, Kunde, Codepage);
                    }
                    else
                    {
                        rueck.BELEGNAME_KUNDE = "K-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_KUNDE, Kunde, Codepage);
                    }
                    try
                    {
                        rueck.BELEGNUMMER_KUNDE = rueck.BELEGNUMMER_KUNDE.Substring(rueck.BELEGNUMMER_KUNDE.IndexOf("BNr")).Replace("BNr ", "");
                    }
                    catch (Exception ex)
                    {
                        // This removes "TA-Nr " with its space, but since every space goes anyway,
                        // the result matches the merchant fallback.
                        rueck.BELEGNUMMER_KUNDE = rueck.BELEGNUMMER_KUNDE?.Replace("TA-Nr ", "").Replace(" ", "");
                    }
                    rueck.Belege[1] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[1] = false;
                }

            }
            // The diagnosis receipt follows the same steps, with prefix D and flag index 2.
            if (Diagnosis.Count() != 0)
            {
                i = 0;
                while (Diagnosis[i].Equals(string.Empty))
                {
                    Diagnosis.RemoveAt(i);
                }
                i = Diagnosis.Count() - 1;
                while (Diagnosis[i].Equals(string.Empty) || Diagnosis[i].Equals("ü"))
                {
                    Diagnosis.RemoveAt(i--);
                }
                try
                {
                    rueck.BELEGNUMMER_DIAGNOSE = Diagnosis.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_DIAGNOSE != null && rueck.BELEGNUMMER_DIAGNOSE != "")
                    {
                        rueck.BELEGNAME_DIAGNOSE = "D" + rueck.BELEGNUMMER_DIAGNOSE.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_DIAGNOSE, Diagnosis, Codepage);
                    }
                    else
                    {
                        rueck.BELEGNAME_DIAGNOSE = "D-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_DIAGNOSE, Diagnosis, Codepage);
                    }
                    try
                    {
                        rueck.BELEGNUMMER_DIAGNOSE = rueck.BELEGNUMMER_DIAGNOSE.Substring(rueck.BELEGNUMMER_DIAGNOSE.IndexOf("BNr")).Replace("BNr ", "");
                    }
                    catch (Exception ex)
                    {
                        rueck.BELEGNUMMER_DIAGNOSE = rueck.BELEGNUMMER_DIAGNOSE?.Replace("TA-Nr", "").Replace(" ", "");
                    }
                    rueck.Belege[2] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[2] = false;
                }

            }
            // The self-test receipt is never searched for a TA-Nr line; its name always comes from
            // the date and time.
            if (SelfTest.Count() != 0)
            {
                i = 0;
                while (SelfTest[i].Equals(string.Empty))
                {
                    SelfTest.RemoveAt(i);
                }
                i = SelfTest.Count() - 1;
                while (SelfTest[i].Equals(string.Empty) || SelfTest[i].Equals("ü"))
                {
                    SelfTest.RemoveAt(i--);
                }
                try
                {
                    rueck.BELEGNAME_SELFTEST = "S" + FileNameDate + FileNameTime + ".fenbenix";
                    File.WriteAllLines(Speicherort + rueck.BELEGNAME_SELFTEST, SelfTest, Codepage);
                }
                catch (Exception ex)
                {
                    // The same lines are written again under an S-Bemerkung name. This second
                    // write has no catch, so its failure leaves Print without setting Belege[3].
                    rueck.BELEGNAME_SELFTEST = "S-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                    File.WriteAllLines(Speicherort + rueck.BELEGNAME_SELFTEST, SelfTest, Codepage);
                }
                try
                {
                    // The name normally holds no BNr, so IndexOf gives -1, Substring throws, and
                    // the catch only strips spaces from the stored name. The file keeps the name
                    // it was written with.
                    rueck.BELEGNAME_SELFTEST = rueck.BELEGNAME_SELFTEST.Substring(rueck.BELEGNAME_SELFTEST.IndexOf("BNr")).Replace("BNr ", "");
                }
                catch (Exception ex)
                {
                    rueck.BELEGNAME_SELFTEST = rueck.BELEGNAME_SELFTEST.Replace("TA-Nr ", "").Replace(" ", "");
                }
                // Set whenever either write returned; this kind has no path that stores false.
                rueck.Belege[3] = true;
            }
            // The reprint receipt follows the merchant steps, with prefix N and flag index 4.
            if (Nachdruck.Count() != 0)
            {
                i = 0;
                while (Nachdruck[i].Equals(string.Empty))
                {
                    Nachdruck.RemoveAt(i);
                }
                i = Nachdruck.Count() - 1;
                while (Nachdruck[i].Equals(string.Empty) || Nachdruck[i].Equals("ü"))
                {
                    Nachdruck.RemoveAt(i--);
                }
                try
                {
                    rueck.BELEGNUMMER_NACHDRUCK = Nachdruck.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_NACHDRUCK != null && rueck.BELEGNUMMER_NACHDRUCK != "")
                    {
                        rueck.BELEGNAME_NACHDRUCK = "N" + rueck.BELEGNUMMER_NACHDRUCK.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_NACHDRUCK, Nachdruck, Codepage);
                    }
                    else
                    {
                        rueck.BELEGNAME_NACHDRUCK = "N-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_NACHDRUCK, Nachdruck, Codepage);
                    }
                    try
                    {
                        rueck.BELEGNUMMER_NACHDRUCK = rueck.BELEGNUMMER_NACHDRUCK.Substring(rueck.BELEGNUMMER_NACHDRUCK.IndexOf("BNr")).Replace("BNr ", "");
                    }
                    catch (Exception ex)
                    {
                        rueck.BELEGNUMMER_NACHDRUCK = rueck.BELEGNUMMER_NACHDRUCK?.Replace("TA-Nr ", "").Replace(" ", "");
                    }
                    rueck.Belege[4] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[4] = false;
                }
            }
            // The end-of-day receipt follows the merchant steps, with prefix E and flag index 5.
            if (EndOfDay.Count() != 0)
            {
                i = 0;
                while (EndOfDay[i].Equals(string.Empty))
                {
                    EndOfDay.RemoveAt(i);
                }
                i = EndOfDay.Count() - 1;
                while (EndOfDay[i].Equals(string.Empty) || EndOfDay[i].Equals("ü"))
                {
                    EndOfDay.RemoveAt(i--);
                }
                try
                {
                    rueck.BELEGNUMMER_ENDOFDAY = EndOfDay.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_ENDOFDAY != "" && rueck.BELEGNUMMER_ENDOFDAY != null)
                    {
                        rueck.BELEGNAME_ENDOFDAY = "E" + rueck.BELEGNUMMER_ENDOFDAY.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_ENDOFDAY, EndOfDay, Codepage);
                    }
                    else
                    {
                        rueck.BELEGNAME_ENDOFDAY = "E-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_ENDOFDAY, EndOfDay, Codepage);
                    }
                    try
                    {
                        // Unlike the merchant step, this also removes a "TA-Nr" that follows BNr
                        // on the same line.
                        rueck.BELEGNUMMER_ENDOFDAY = rueck.BELEGNUMMER_ENDOFDAY.Substring(rueck.BELEGNUMMER_ENDOFDAY.IndexOf("BNr")).Replace("BNr ", "").Replace("TA-Nr", "");
                    }
                    catch (Exception ex)
                    {
                        rueck.BELEGNUMMER_ENDOFDAY = rueck.BELEGNUMMER_ENDOFDAY?.Replace("TA-Nr ", "").Replace(" ", "");
                    }
                    rueck.Belege[5] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[5] = false;
                }

            }
            // The duplicate receipt follows the end-of-day steps, with prefix R and flag index 6.
            if (Duplikat.Count() != 0)
            {
                i = 0;
                while (Duplikat[i].Equals(string.Empty))
                {
                    Duplikat.RemoveAt(i);
                }

                i = Duplikat.Count() - 1;
                while (Duplikat[i].Equals(string.Empty) || Duplikat[i].Equals("ü"))
                {
                    Duplikat.RemoveAt(i--);
                }

                try
                {
                    rueck.BELEGNUMMER_DUPLIKAT = Duplikat.Find(s => s.Contains("TA-Nr"));
                    if (rueck.BELEGNUMMER_DUPLIKAT != "" && rueck.BELEGNUMMER_DUPLIKAT != null)
                    {
                        rueck.BELEGNAME_DUPLIKAT = "R" + rueck.BELEGNUMMER_DUPLIKAT.Replace("TA-Nr", "").Replace("BNr", "").Replace(" ", "") + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_DUPLIKAT, Duplikat, Codepage);
                    }
                    else
                    {
                        rueck.BELEGNAME_DUPLIKAT = "R-Bemerkung" + FileNameDate + FileNameTime + ".fenbenix";
                        File.WriteAllLines(Speicherort + rueck.BELEGNAME_DUPLIKAT, Duplikat, Codepage);
                    }
                    try
                    {
                        rueck.BELEGNUMMER_DUPLIKAT = rueck.BELEGNUMMER_DUPLIKAT.Substring(rueck.BELEGNUMMER_DUPLIKAT.IndexOf("BNr")).Replace("BNr ", "").Replace("TA-Nr", "");
                    }
                    catch (Exception ex)
                    {
                        rueck.BELEGNUMMER_DUPLIKAT = rueck.BELEGNUMMER_DUPLIKAT?.Replace("TA-Nr ", "").Replace(" ", "");
                    }
                    rueck.Belege[6] = true;
                }
                catch (Exception ex)
                {
                    rueck.Belege[6] = false;
                }


            }

            // Print returns the same object it was given, now carrying the names, numbers and
            // flags. Kinds not found leave its fields and flags as they were before the call.
            return rueck;
        }
    }
}
