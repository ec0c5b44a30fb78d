using System;
using System.Linq;
using System.Text;
using System.Data;
using System.IO;
using System.Windows.Forms;

namespace DSFinVK
{
    class ExportToCSV
    {
        /// <summary>
        /// Appends rows to pSaveTo\DateiName as semicolon-separated UTF-8. If loeschen is "1", an
        /// existing file first becomes Backup\DateiName.fenbenix, replacing an older backup. If
        /// ueberschrift is "1", captions are written only when the file is new, so later databases
        /// appending to it add no second header.
        /// </summary>
        public void export(string DateiName, ref DataTable pContent, string pSaveTo, string loeschen, string ueberschrift)
        {
            DataTable Content = pContent;
            GC.Collect();
            GC.WaitForFullGCComplete();
            if (loeschen == "1")
            {

                if (File.Exists(pSaveTo + @"\" + DateiName))
                {
                    Directory.CreateDirectory(pSaveTo + @"\Backup"); // Erstellt ein Backup der alten Datei mit *.fenbenix
                    try
                    {
                        File.Delete(pSaveTo + @"\Backup\" + DateiName + ".fenbenix");
                    }
                    catch
                    {
                        System.Windows.Forms.MessageBox.Show("Datei konnte nicht gelöscht werden: " + DateiName, "Fehler", MessageBoxButtons.OK);
                    }
                    // Copy does not overwrite, so this throws if the old backup could not be
                    // deleted.
                    System.IO.File.Copy(pSaveTo + @"\" + DateiName, pSaveTo + @"\Backup\" + DateiName + ".fenbenix");
                    File.Delete(pSaveTo + @"\" + DateiName);
                }
            }
            if (ueberschrift == "1")
            {
                if (DateiName == "subitems.csv")
                {
                    Console.WriteLine("hi");
                }
                if (!File.Exists(pSaveTo + @"\" + DateiName)) { File.AppendAllText(pSaveTo + @"\" + DateiName, string.Join(";", Content.Columns.Cast<DataColumn>().Select(columns => columns.Caption).ToArray()) + Environment.NewLine, Encoding.UTF8); }
            }
            GC.Collect();
            GC.WaitForFullGCComplete();
            if (Content.Rows.Cast<DataRow>().Count() != 0)
            {
                File.AppendAllText(pSaveTo + @"\" + DateiName, string.Join(Environment.NewLine, Content.Rows.Cast<DataRow>().Select(row => string.Join(";", Content.Columns.Cast<DataColumn>().Select(column => Feld(row[column.ColumnName]))))) + Environment.NewLine, Encoding.UTF8);
            }
            // Leaves an empty file so every expected CSV exists even without rows.
            if (!File.Exists(pSaveTo + @"\" + DateiName)) { File.AppendAllText(pSaveTo + @"\" + DateiName, ""); }
            GC.Collect(3, GCCollectionMode.Forced);
            GC.WaitForFullGCComplete();

        }

        /// <summary>
        /// A value that holds the separator, a quote or a line break is enclosed in quotes, with its
        /// quotes doubled: Brot; hell becomes "Brot; hell".
        /// </summary>
        private static string Feld(object value)
        {
            string text = Convert.ToString(value);
            return text.IndexOfAny(new[] { ';', '"', '\r', '\n' }) < 0 ? text : "\"" + text.Replace("\"", "\"\"") + "\"";
        }
    }
}
