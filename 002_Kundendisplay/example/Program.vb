''' <summary>
''' One sale as a POS drives the customer display, a step every second or two.
''' </summary>
Module Program

    ''' <summary>
    ''' Waits while the display keeps answering (its timers and the popup call back into the form).
    ''' </summary>
    Private Sub Warten(millisekunden As Integer)
        Dim ende As DateTime = DateTime.Now.AddMilliseconds(millisekunden)
        While DateTime.Now < ende
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Sub Main()
        ' The display parses and formats amounts such as "12,50", also on its timers' threads.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture

        ' A welcome picture for Grafik_Setzen.
        Dim grafik As String = IO.Path.Combine(IO.Path.GetTempPath(), "kundendisplay-beispiel.png")
        Using bild As New Bitmap(400, 200)
            Using g As Graphics = Graphics.FromImage(bild)
                g.Clear(Color.FromArgb(2, 115, 195))
                g.DrawString("Beispiel-Laden", New Font("Verdana", 28), Brushes.White, 20, 70)
            End Using
            bild.Save(grafik)
        End Using

        Dim anzeige As New Kundendisplay.CustomerDisplayController
        anzeige.Waehrung = "EUR"
        anzeige.Initialisieren(1, 5, 3)
        anzeige.Texte_Setzen(1, "T", "Herzlich willkommen!")
        anzeige.Texte_Setzen(2, "D", "")
        anzeige.Texte_Setzen(3, "U", "")
        anzeige.Texte_Setzen(4, "T", "")
        anzeige.Grafik_Setzen(grafik)
        anzeige.MitarbeiterName_Setzen("Anna")
        Warten(2000)

        anzeige.Neuer_Abverkauf()
        Dim artikel() As String = {"Brot", "Milch", "Käse", "Äpfel", "Kaffee", "Butter", "Saft"}
        Dim preise() As String = {"2,49", "1,19", "3,80", "2,99", "6,49", "1,99", "1,79"}
        For i As Integer = 0 To artikel.Length - 1
            anzeige.position((i + 1).ToString, "1", artikel(i), preise(i))
            Warten(1000)
        Next
        ' Position 1 is no longer in the grid: its change shows the "Änderung!" popup.
        anzeige.position("1", "2", "Brot", "4,98")
        Warten(2500)

        anzeige.Bezahlen("23,23")
        Warten(1500)
        anzeige.Gegeben("50")
        Warten(2000)
        anzeige.BezahlVorgangAbgeschlossen()
        Warten(5000)

        anzeige.KundenDisplayBeenden()
    End Sub

End Module
