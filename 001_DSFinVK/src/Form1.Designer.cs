using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace DSFinVK
{
    public class Form1 : System.Windows.Forms.Form
    {
        public Form1()
        {
            InitializeComponent();
        }

        internal static string I_PASSWD;
        internal static string[] I_CONNECTIONSTRINGS = { "", "", "", "", "", "", "", "", "", "" };
        internal static string I_CONNECTIONSTRING = "";
        internal static string I_DATEFROM = "";
        internal static string I_DATETO = "";
        internal static string I_ABLAGEORT = "";
        internal static string I_KASSENABSCHLUSS = "";
        internal static string I_LOESCHEN = "";
        internal static string I_UEBERSCHRIFT = "";


        private System.ComponentModel.BackgroundWorker BackgroundWorker1;
        internal System.Windows.Forms.Button buttonClose;
        internal System.Windows.Forms.ProgressBar progressBar1;
        internal System.Windows.Forms.Label LabelAnzeige;
        internal System.Windows.Forms.Label labelKassenNr;
        internal System.Windows.Forms.Label label2;
        private System.ComponentModel.IContainer components = null;


        private string passwdSave="CHANGE_ME_PASSWORD";
        private int ERR = 0;

        private void buttonClose_Click(object sender, EventArgs e)
        {
            Dispose();
        }

        /// <summary>
        /// Benutzeroberfläche anzeigen
        /// </summary>
        private int Export()
        {
            BackgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            if (passwdSave.Equals(I_PASSWD))
            {
                Show();
                BackgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(Run_Do);
                BackgroundWorker1.WorkerSupportsCancellation = true;
                BackgroundWorker1.RunWorkerAsync();
                return ERR;
            }
            else
            {
                return -1;
            }
        }

        private void Run_Do(Object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            int i;
            for (i = 0; i < I_CONNECTIONSTRINGS.Length; i++)
            {
                if (I_CONNECTIONSTRINGS[i] != "")
                {
                    labelKassenNr.Invoke(new MethodInvoker(() => labelKassenNr.Text = i.ToString() ));
                    I_CONNECTIONSTRING = I_CONNECTIONSTRINGS[i];
                    Do(sender, e);
                    I_LOESCHEN = "0";
                }
            }
            progressBar1.Invoke(new MethodInvoker(() => progressBar1.Visible = false)); 
            LabelAnzeige.Invoke(new MethodInvoker(() => { 
                LabelAnzeige.Font = new System.Drawing.Font("Verdana", Width / Height * 5);
                LabelAnzeige.Text = ERR == 0 ? "Fertig." : "Fehler " + ERR + "."; 
                LabelAnzeige.Location = new System.Drawing.Point((Width / 2) - LabelAnzeige.Width / 2, (Height / 2) - LabelAnzeige.Height); }));
            Invoke(new MethodInvoker(() => buttonClose.Visible = true));
            BackgroundWorker1.CancelAsync();
            try
            {
                Cursor = Cursors.Default;
            }
            catch (Exception)
            {

            }
        }

        private void Do(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
             
            try
            {
                System.Collections.ArrayList list = new System.Collections.ArrayList();
                list.Add("cashpointclosing.csv|Stamm_Abschluss");
                list.Add("location.csv|Stamm_Orte");
                list.Add("cashregister.csv|Stamm_Kassen");
                list.Add("slaves.csv|Stamm_Terminals");
                list.Add("pa.csv|Stamm_Agenturen");
                list.Add("vat.csv|Stamm_USt");
                list.Add("tse.csv|Stamm_TSE");
                list.Add("businesscases.csv|Z_GV_Typ");
                list.Add("payment.csv|Z_Zahlart");
                list.Add("cash_per_currency.csv|Z_Waehrungen");
                list.Add("transactions.csv|Bonkopf");
                list.Add("allocation_groups.csv|Bonkopf_AbrKreis");
                list.Add("transactions_vat.csv|Bonkopf_USt");
                list.Add("datapayment.csv|Bonkopf_Zahlarten");
                list.Add("lines.csv|Bonpos");
                list.Add("lines_vat.csv|Bonpos_USt");
                list.Add("itemamounts.csv|Bonpos_Preisfindung");
                list.Add("subitems.csv|Bonpos_Zusatzinfo");
                list.Add("references.csv|Bon_Referenzen");
                list.Add("transactions_tse.csv|TSE_Transaktionen");



                foreach (var lstitem in list)
                {
                    DBAbfragen DBAbfrage = new DBAbfragen();
                    ExportToCSV ToCSV = new ExportToCSV();
                    System.Collections.ArrayList WhereFirst = new System.Collections.ArrayList();
                    System.Collections.ArrayList Sign = new System.Collections.ArrayList();
                    System.Collections.ArrayList WhereSecond = new System.Collections.ArrayList();
                    WhereFirst.Add("Z_ERSTELLUNG");
                    Sign.Add(">=");
                    WhereSecond.Add(I_DATEFROM);
                    WhereFirst.Add("Z_ERSTELLUNG");
                    Sign.Add("<=");
                    WhereSecond.Add(I_DATETO);
                    if (I_KASSENABSCHLUSS != "" && I_KASSENABSCHLUSS != null)
                    {
                        WhereFirst.Add("Z_NR");
                        Sign.Add("=");
                        WhereSecond.Add(I_KASSENABSCHLUSS);
                    }
                    string[] Names = lstitem.ToString().Split('|');
                    DataTable tmp = new DataTable();
                    LabelAnzeige.Invoke(new MethodInvoker(() => LabelAnzeige.Text = Names[0]));

                    int anz=0;
                    try
                    {
                        anz = DBAbfrage.DBAbfragenCount(Names.Last(), WhereFirst, Sign, WhereSecond, true);
                    }
                    catch (Exception)
                    {
                        ERR = -2;
                    }
                    anz = 100000;
                    progressBar1.Invoke(new MethodInvoker(() => progressBar1.Maximum = anz));

                    int pageSize = 100000;
                    int page = 1;
                    int offset = 0;

                    progressBar1.Invoke(new MethodInvoker(() => progressBar1.Value = 0));
                    try
                    {
                        tmp = DBAbfrage.DBAbfrage(Names.Last(), WhereFirst, Sign, WhereSecond, pageSize, offset, true);
                    }
                    catch (Exception)
                    {
                        ERR = -3;
                        // Without its rows the table is not exported, so an older file stays as it is.
                        continue;
                    }
                    progressBar1.Invoke(new MethodInvoker(() => progressBar1.Value = anz / 2));
                    try
                    {
                        ToCSV.export(Names.First(), ref tmp, I_ABLAGEORT, I_LOESCHEN, I_UEBERSCHRIFT);
                    }
                    catch (Exception)
                    {
                        // A file that can't be written doesn't stop the tables after it.
                        ERR = -4;
                    }
                    if (pageSize*page < anz)
                    {
                        progressBar1.Invoke(new MethodInvoker(() => progressBar1.Value = (pageSize * page)));
                    }
                    else
                    {
                        progressBar1.Invoke(new MethodInvoker(() => progressBar1.Value = (anz-1)));
                    }
                    tmp.Clear();
                    WhereFirst.Clear();
                    WhereSecond.Clear();
                    Sign.Clear();
                    tmp.Dispose();
                    DBAbfrage = null;
                    Names = null;
                    ToCSV = null;
                    GC.Collect(3, GCCollectionMode.Forced);
                    GC.WaitForFullGCComplete();
                }
            }
            catch (Exception)
            {
                ERR = -10;
            }
        }

        private void Form1_Load(System.Object sender, System.EventArgs e)
        {

            string[] args = System.Environment.GetCommandLineArgs();
            if (args.Length > 1)
            {
                for (int i = 0; i < args.Length - 1; i++)
                {
                    switch (args[i])
                    {
                        case "-c0": I_CONNECTIONSTRINGS[0] = args[i + 1]; i++; break;
                        case "-c1": I_CONNECTIONSTRINGS[1] = args[i + 1]; i++; break;
                        case "-c2": I_CONNECTIONSTRINGS[2] = args[i + 1]; i++; break;
                        case "-c3": I_CONNECTIONSTRINGS[3] = args[i + 1]; i++; break;
                        case "-c4": I_CONNECTIONSTRINGS[4] = args[i + 1]; i++; break;
                        case "-c5": I_CONNECTIONSTRINGS[5] = args[i + 1]; i++; break;
                        case "-c6": I_CONNECTIONSTRINGS[6] = args[i + 1]; i++; break;
                        case "-c7": I_CONNECTIONSTRINGS[7] = args[i + 1]; i++; break;
                        case "-c8": I_CONNECTIONSTRINGS[8] = args[i + 1]; i++; break;
                        case "-c9": I_CONNECTIONSTRINGS[9] = args[i + 1]; i++; break;
                        case "-p": I_PASSWD = args[i + 1]; i++; break;
                        case "-df": I_DATEFROM = args[i + 1]; i++; break;
                        case "-dt": I_DATETO = args[i + 1]; i++; break;
                        case "-ao": I_ABLAGEORT = args[i + 1]; i++; break;
                        case "-ka": I_KASSENABSCHLUSS = args[i + 1]; i++; break;
                        case "-l": I_LOESCHEN = args[i + 1]; i++; break;
                        case "-u": I_UEBERSCHRIFT = args[i + 1]; i++; break;

                    }
                }
                // A wrong password exports nothing and ends the program, as no arguments do.
                if (Export() == -1)
                {
                    Application.Exit();
                }
            }
            else
            {
                Application.Exit();
            }
        }


        #region Windows Form-Designer generated code


        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.buttonClose = new System.Windows.Forms.Button();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.LabelAnzeige = new System.Windows.Forms.Label();
            this.labelKassenNr = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // buttonClose
            // 
            this.buttonClose.Location = new System.Drawing.Point(521, 99);
            this.buttonClose.Name = "buttonClose";
            this.buttonClose.Size = new System.Drawing.Size(134, 23);
            this.buttonClose.TabIndex = 35;
            this.buttonClose.Text = "Schließen";
            this.buttonClose.UseVisualStyleBackColor = true;
            this.buttonClose.Visible = false;
            this.buttonClose.Click += new System.EventHandler(this.buttonClose_Click);
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(243, 57);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(412, 27);
            this.progressBar1.TabIndex = 34;
            // 
            // LabelAnzeige
            // 
            this.LabelAnzeige.AutoSize = true;
            this.LabelAnzeige.Location = new System.Drawing.Point(88, 71);
            this.LabelAnzeige.Name = "LabelAnzeige";
            this.LabelAnzeige.Size = new System.Drawing.Size(32, 13);
            this.LabelAnzeige.TabIndex = 33;
            this.LabelAnzeige.Text = "Datei";
            // 
            // labelKassenNr
            // 
            this.labelKassenNr.AutoSize = true;
            this.labelKassenNr.Location = new System.Drawing.Point(88, 26);
            this.labelKassenNr.Name = "labelKassenNr";
            this.labelKassenNr.Size = new System.Drawing.Size(36, 13);
            this.labelKassenNr.TabIndex = 36;
            this.labelKassenNr.Text = "Kasse";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 26);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(53, 13);
            this.label2.TabIndex = 37;
            this.label2.Text = "KasseNr.:";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(677, 133);
            this.ControlBox = false;
            this.Controls.Add(this.label2);
            this.Controls.Add(this.labelKassenNr);
            this.Controls.Add(this.buttonClose);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.LabelAnzeige);
            this.Name = "Form1";
            this.Text = "DSFinVK_Export";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
