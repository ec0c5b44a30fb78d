/*
 * Reads export tables through OLE DB from the data source whose connection string is in
 * Form1.I_CONNECTIONSTRING at the time of the call. DBAbfrage and DBAbfragenCount build the same
 * WHERE clause from three parallel lists of column, operator and value. Each condition gets a
 * positional ? placeholder and a parameter, added in the same order. DBAbfrage fills a DataTable
 * with the column list that Tables gives for the table, and DBAbfragenCount returns how many rows
 * match. Each call opens and closes its own connection and then forces a garbage collection.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.OleDb;
using System.Text;

namespace DSFinVK
{
    class DBAbfragen
    {
        /// <summary>
        /// Each row pairs a table name with the columns to select. The list fixes the column order
        /// of the returned DataTable and so of the CSV written from it; a table that is not listed
        /// is read with *.
        /// </summary>
        private string[,] Tables =new string [,] {
                { "Bon_Referenzen", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,POS_ZEILE,REF_TYP,REF_NAME,REF_DATUM,REF_Z_KASSE_ID,REF_Z_NR,REF_BON_ID" },
                { "Bonkopf", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,BON_NR,BON_TYP,BON_NAME,TERMINAL_ID,BON_STORNO,BON_START,BON_ENDE,BEDIENER_ID,BEDIENER_NAME,UMS_BRUTTO,KUNDE_NAME,KUNDE_ID,KUNDE_TYP,KUNDE_STRASSE,KUNDE_PLZ,KUNDE_ORT,KUNDE_LAND,KUNDE_USTID,BON_NOTIZ" },
                { "Bonkopf_AbrKreis", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,ABRECHNUNGSKREIS" },
                { "Bonkopf_USt", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,UST_SCHLUESSEL,BON_BRUTTO,BON_NETTO,BON_UST" },
                { "Bonkopf_Zahlarten", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,ZAHLART_TYP,ZAHLART_NAME,ZAHLWAEH_CODE,ZAHLWAEH_BETRAG,BASISWAEH_BETRAG" },
                { "Bonpos", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,POS_ZEILE,GUTSCHEIN_NR,ARTIKELTEXT,POS_TERMINAL_ID,GV_TYP,GV_NAME,INHAUS,P_STORNO,AGENTUR_ID,ART_NR,GTIN,WARENGR_ID,WARENGR,MENGE,FAKTOR,EINHEIT,STK_BR" },
                { "Bonpos_Preisfindung", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,POS_ZEILE,TYP,UST_SCHLUESSEL,PF_BRUTTO,PF_NETTO,PF_UST" },
                { "Bonpos_USt", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,POS_ZEILE,UST_SCHLUESSEL,POS_BRUTTO,POS_NETTO,POS_UST" },
                { "Bonpos_Zusatzinfo", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,POS_ZEILE,ZI_ART_NR,ZI_GTIN,ZI_NAME,ZI_WARENGR_ID,ZI_WARENGR,ZI_MENGE,ZI_FAKTOR,ZI_EINHEIT,ZI_UST_SCHLUESSEL,ZI_BASISPREIS_BRUTTO,ZI_BASISPREIS_NETTO,ZI_BASISPREIS_UST" },
                { "Stamm_Abschluss", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,Z_BUCHUNGSTAG,TAXONOMIE_VERSION,Z_START_ID,Z_ENDE_ID,NAME,STRASSE,PLZ,ORT,LAND,STNR,USTID,Z_SE_ZAHLUNGEN,Z_SE_BARZAHLUNGEN" },
                { "Stamm_Agenturen", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,AGENTUR_ID,AGENTUR_NAME,AGENTUR_STRASSE,AGENTUR_PLZ,AGENTUR_ORT,AGENTUR_LAND,AGENTUR_STNR,AGENTUR_USTID" },
                { "Stamm_Kassen", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,KASSE_BRAND,KASSE_MODELL,KASSE_SERIENNR,KASSE_SW_BRAND,KASSE_SW_VERSION,KASSE_BASISWAEH_CODE,KEINE_UST_ZUORDNUNG" },
                { "Stamm_Orte", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,LOC_NAME,LOC_STRASSE,LOC_PLZ,LOC_ORT,LOC_LAND,LOC_USTID" },
                { "Stamm_Terminals", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,TERMINAL_ID,TERMINAL_BRAND,TERMINAL_MODELL,TERMINAL_SERIENNR,TERMINAL_SW_BRAND,TERMINAL_SW_VERSION" },
                { "Stamm_TSE", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,TSE_ID,TSE_SERIAL,TSE_SIG_ALGO,TSE_ZEITFORMAT,TSE_PD_ENCODING,TSE_PUBLIC_KEY,TSE_ZERTIFIKAT_I,TSE_ZERTIFIKAT_II,TSE_ZERTIFIKAT_III,TSE_ZERTIFIKAT_IV,TSE_ZERTIFIKAT_V" },
                { "Stamm_USt", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,UST_SCHLUESSEL,UST_SATZ,UST_BESCHR" },
                { "TSE_Transaktionen", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,BON_ID,TSE_ID,TSE_TANR,TSE_TA_START,TSE_TA_ENDE,TSE_TA_VORGANGSART,TSE_TA_SIGZ,TSE_TA_SIG,TSE_TA_FEHLER,TSE_VORGANGSDATEN" },
                { "Z_GV_Typ", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,GV_TYP,GV_NAME,AGENTUR_ID,UST_SCHLUESSEL,Z_UMS_BRUTTO,Z_UMS_NETTO,Z_UST" },
                { "Z_Waehrungen", "Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,ZAHLART_WAEH,ZAHLART_BETRAG_WAEH" },
                { "Z_Zahlart","Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,ZAHLART_TYP,ZAHLART_NAME,Z_ZAHLART_BETRAG" }
        };

        /// <summary>
        /// Returns the rows of Table that meet every condition, joined by AND. Sign and WhereSecond
        /// need at least as many entries as WhereFirst, since they are read at the same index. With
        /// WhereFirstIsField true, WhereFirst holds column names; with false, each name is written
        /// in single quotes as a text literal. If opening or filling throws, the exception reaches
        /// the caller after the connection is closed.
        /// </summary>
        public DataTable DBAbfrage(string Table, ArrayList WhereFirst, ArrayList Sign, ArrayList WhereSecond, int limit, int offset, bool WhereFirstIsField)
        {
            string connectionString = Form1.I_CONNECTIONSTRING;
            OleDbConnection conn = new OleDbConnection(connectionString);
            OleDbCommand command = new OleDbCommand();
            StringBuilder tmp = new StringBuilder();
            for (int i = 0; i <= WhereFirst.Count - 1; i++)
            {
                // An empty column name leaves just Sign followed by the placeholder, so Sign then
                // supplies the whole left side of the condition.
                if (WhereFirst[i].ToString() == "")
                {
                    tmp.AppendFormat(Sign[i] + " ?");
                }
                else
                {
                    if (WhereFirst[i].ToString() == "Z_NR")
                    {
                        if (WhereFirstIsField == true)
                        {
                            tmp.AppendFormat(WhereFirst[i] + " " + Sign[i] + " ?");
                        }
                        else
                        {
                            tmp.AppendFormat("'" + WhereFirst[i] + "' " + Sign[i] + " ?");
                        }

                    }
                    else
                    {
                        if (WhereFirstIsField == true)
                        {
                            tmp.AppendFormat(WhereFirst[i] + " " + Sign[i] + " ?");
                        }
                        else
                        {
                            tmp.AppendFormat("'" + WhereFirst[i] + "' " + Sign[i] + " ?");
                        }
                    }
                }
                long zNr;
                // OLE DB binds ? placeholders by position, so exactly one parameter is added per
                // condition in loop order. A Z_NR value that parses as a whole number is bound as
                // a long, so "42" becomes 42. Any other value is bound as given, and null is bound
                // as an empty string.
                if (WhereFirst[i].ToString() == "Z_NR" && long.TryParse(Convert.ToString(WhereSecond[i]), out zNr))
                {
                    command.Parameters.AddWithValue("?", zNr);
                }
                else
                {
                    command.Parameters.AddWithValue("?", WhereSecond[i] ?? "");
                }
                // AND goes only between conditions. With column names and three conditions, the
                // clause reads Z_ERSTELLUNG >= ? AND Z_ERSTELLUNG <= ? AND Z_NR = ?.
                if (i < WhereFirst.Count - 1)
                {
                    tmp.AppendFormat(" AND ");
                }
            }
            int iIndex;
            string SpaltenListe;
            SpaltenListe = "*";
            // The first matching table name wins, and SpaltenListe keeps * when no name matches.
            for (iIndex = 0; iIndex < this.Tables.Length - 1; iIndex++)
            {
                if (this.Tables[iIndex, 0] == Table)
                {
                    SpaltenListe = this.Tables[iIndex, 1];
                    break;
                }
            }
            // The table name and the column list are inserted into the SQL text directly, while
            // only the condition values travel as parameters.
            command.CommandText = string.Format("SELECT {4} FROM {0} WHERE {1} ;", Table, tmp, limit, offset, SpaltenListe);
            command.Connection = conn;
            OleDbDataAdapter oleda = new OleDbDataAdapter(command);
            DataTable dtblGrid = new DataTable();
            // finally closes and disposes the connection, command and adapter whether or not Fill
            // succeeds.
            try
            {
                conn.Open();
                oleda.Fill(dtblGrid);
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                command.Dispose();
                oleda.Dispose();
            }
            CollectGarbage();
            return dtblGrid;
        }
        /// <summary>
        /// Counts the rows that match the same conditions as DBAbfrage, with the clause built the
        /// same way, so both calls take identical lists for a table.
        /// </summary>
        public int DBAbfragenCount(string Table, ArrayList WhereFirst, ArrayList Sign, ArrayList WhereSecond, bool WhereFirstIsField)
        {
            string connectionString = Form1.I_CONNECTIONSTRING;
            OleDbConnection conn = new OleDbConnection(connectionString);
            OleDbCommand command = new OleDbCommand();
            StringBuilder tmp = new StringBuilder();
            for (int i = 0; i <= WhereFirst.Count - 1; i++)
            {
                if (WhereFirst[i].ToString() == "")
                {
                    tmp.AppendFormat(Sign[i] + " ?");
                }
                else
                {
                    if (WhereFirst[i].ToString() == "Z_NR")
                    {
                        if (WhereFirstIsField == true)
                        {
                            tmp.AppendFormat(WhereFirst[i] + " " + Sign[i] + " ?");
                        }
                        else
                        {
                            tmp.AppendFormat("'" + WhereFirst[i] + "' " + Sign[i] + " ?");
                        }

                    }
                    else
                    {
                        if (WhereFirstIsField == true)
                        {
                            tmp.AppendFormat(WhereFirst[i] + " " + Sign[i] + " ?");
                        }
                        else
                        {
                            tmp.AppendFormat("'" + WhereFirst[i] + "' " + Sign[i] + " ?");
                        }
                    }
                }
                long zNr;
                if (WhereFirst[i].ToString() == "Z_NR" && long.TryParse(Convert.ToString(WhereSecond[i]), out zNr))
                {
                    command.Parameters.AddWithValue("?", zNr);
                }
                else
                {
                    command.Parameters.AddWithValue("?", WhereSecond[i] ?? "");
                }
                if (i < WhereFirst.Count - 1)
                {
                    tmp.AppendFormat(" AND ");
                }
            }

            // COUNT(Z_KASSE_ID) counts only rows whose Z_KASSE_ID is not null, and the result
            // column is named anz so it can be read by name below.
            command.CommandText = string.Format("SELECT COUNT(Z_KASSE_ID) AS anz FROM {0} WHERE {1}", Table, tmp);
            command.Connection = conn;              
            int anz = 0;
            try
            {
                conn.Open();
                using (OleDbDataReader record = command.ExecuteReader())
                {
                    // An aggregate without GROUP BY returns one row even when nothing matches,
                    // with a count of 0, so this single Read lands on it.
                    record.Read();
                    anz = int.Parse(record["anz"].ToString());
                    
                }
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                command.Dispose();
            }
            CollectGarbage();
            return anz;
        }
        #region "Garbage collection"
        /// <summary>
        /// Forces a blocking full collection.
        /// </summary>
        private void CollectGarbage()
        {
            // Generation 3 lies above the highest generation, so every generation is collected.
            GC.Collect(3, GCCollectionMode.Forced);
            GC.WaitForFullGCComplete();
        }
        #endregion
    }
}
