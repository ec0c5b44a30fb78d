Imports System.IO
Imports Kundendisplay

''' <summary>
''' Drives the customer display as a POS does and reads the display's own labels.
''' </summary>
Public Class CustomerDisplayControllerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own controller and
    ''' opens its own display form, which Dispose closes.
    ''' </summary>
    Private ReadOnly Anzeige As New CustomerDisplayController
    ''' <summary>
    ''' Zeilen reads only the names Label0 up to this count minus one, so it must equal the row
    ''' count handed to Initialisieren.
    ''' </summary>
    Private Zeilenanzahl As Integer
    ''' <summary>Message boxes that the display showed; a timer closes them.</summary>
    Private ReadOnly Meldungen As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks only while messages are pumped, either by Warten or by the modal
    ''' loop of an open message box, so it can close a box that would otherwise block the test.
    ''' </summary>
    Private WithEvents Schliesser As New Timer With {.Interval = 100}

    ''' <summary>
    ''' With de-DE, "2,50" parses as 2.5 and totals come out as "7,70"; currency is set before any
    ''' Initialisieren, and every price label in the tests carries the "EUR" suffix.
    ''' </summary>
    Public Sub New()
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Anzeige.Waehrung = "EUR"
        Schliesser.Start()
    End Sub

    ''' <summary>
    ''' The timer is disposed first so it cannot close forms during teardown; the display is closed
    ''' only if a test opened it and did not already close it, as Version_IstDieDerBibliothek never
    ''' opens one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Schliesser.Dispose()
        If Anzeige.KundenDisplay IsNot Nothing AndAlso Not Anzeige.KundenDisplay.IsDisposed Then
            Anzeige.KundenDisplayBeenden()
        End If
    End Sub

    ''' <summary>
    ''' Any open form that is not the display counts as a message box: its caption is recorded and
    ''' it is closed; ToList copies OpenForms first because closing a form changes that collection
    ''' mid-loop.
    ''' </summary>
    Private Sub Schliesser_Tick() Handles Schliesser.Tick
        For Each meldung As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) Not TypeOf f Is Kundendisplay.Kundendisplay).ToList()
            Meldungen.Add(meldung.Text)
            meldung.Close()
        Next
    End Sub

    ''' <summary>
    ''' Opens on screen 1 with the third argument fixed at 1 and keeps the row count for Zeilen.
    ''' </summary>
    Private Sub Starten(zeilen As Integer)
        Zeilenanzahl = zeilen
        Anzeige.Initialisieren(1, zeilen, 1)
    End Sub

    ''' <summary>Lets the display's timers and its popup call back into the form.</summary>
    Private Sub Warten(millisekunden As Integer, Optional bis As Func(Of Boolean) = Nothing)
        ' The loop ends at the deadline or as soon as bis returns True; a timeout returns
        ' silently, so callers assert the condition again afterwards.
        Dim ende As DateTime = DateTime.Now.AddMilliseconds(millisekunden)
        While DateTime.Now < ende AndAlso (bis Is Nothing OrElse Not bis())
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Child index 0 is the front of the form's z-order, so the welcome panel is showing when it
    ''' sits there.
    ''' </summary>
    Private Function WillkommenVorne() As Boolean
        Return Anzeige.KundenDisplay.Controls.GetChildIndex(Anzeige.KundenDisplay.PanelGutenTag) = 0
    End Function

    ''' <summary>The visible grid rows as "menge|name|preis".</summary>
    Private Function Zeilen() As String()
        ' Each row is "Label" & i, "LabelArtikelname" & i and "LabelPreis" & i, joined with "|";
        ' in payment mode the article label is empty, giving "Preis:||12,50".
        Dim grid As Control.ControlCollection = Anzeige.KundenDisplay.PanelKundenGrid.Controls
        Return Enumerable.Range(0, Zeilenanzahl).Where(Function(i) grid("Label" & i).Visible).
            Select(Function(i) grid("Label" & i).Text & "|" & grid("LabelArtikelname" & i).Text & "|" & grid("LabelPreis" & i).Text).ToArray()
    End Function

    <Fact>
    Public Sub Initialisieren_FuelltDenBildschirmUndBeginntNachBeendenNeu()
        Starten(3)
        Dim erstes As Kundendisplay.Kundendisplay = Anzeige.KundenDisplay
        Assert.True(erstes.Visible)
        Assert.Equal(Screen.AllScreens(0).Bounds, erstes.Bounds)
        Assert.True(WillkommenVorne())

        ' Closing disposes the form, so the next Initialisieren must build a new one.
        Anzeige.KundenDisplayBeenden()
        Assert.True(erstes.IsDisposed)

        ' An unknown screen is reported, and the display opens on screen 1.
        Anzeige.Initialisieren(99, 3, 1)
        ' Screen 99 raised one message box, which Schliesser caught and closed.
        Assert.Single(Meldungen)
        Assert.NotSame(erstes, Anzeige.KundenDisplay)
        Assert.True(Anzeige.KundenDisplay.Visible)
        Assert.Equal(Screen.AllScreens(0).Bounds, Anzeige.KundenDisplay.Bounds)
    End Sub

    <Fact>
    Public Sub TexteSetzen_TextDatumUhrzeitUndLeereZeile()
        Starten(3)
        Dim f As Kundendisplay.Kundendisplay = Anzeige.KundenDisplay
        Anzeige.Texte_Setzen(1, "T", "Willkommen")
        Anzeige.Texte_Setzen(2, "D", "")
        Anzeige.Texte_Setzen(3, "U", "")
        Anzeige.Texte_Setzen(4, "T", "")
        ' Date and time lines are filled by the display's timers, so the asserts wait 1.5 s for
        ' them to run.
        Warten(1500)
        Assert.Equal("Willkommen", f.LabelGutenTagZeile1.Text)
        Assert.Equal(DateTime.Now.ToLongDateString(), f.LabelGutenTagZeile2.Text)
        Assert.Matches("^\d\d:\d\d:\d\d$", f.LabelGutenTagZeile3.Text)
        Assert.False(f.LabelGutenTagZeile4.Visible)

        ' The time takes over the date's line, the date moves to line 4, and line 3 keeps its text.
        Anzeige.Texte_Setzen(2, "U", "")
        Anzeige.Texte_Setzen(4, "D", "")
        Anzeige.Texte_Setzen(3, "T", "fest")
        Warten(1500)
        Assert.Matches("^\d\d:\d\d:\d\d$", f.LabelGutenTagZeile2.Text)
        Assert.Equal("fest", f.LabelGutenTagZeile3.Text)
        Assert.True(f.LabelGutenTagZeile4.Visible)
        Assert.Equal(DateTime.Now.ToLongDateString(), f.LabelGutenTagZeile4.Text)
    End Sub

    <Fact>
    Public Sub GrafikSetzen_ZeigtDasBildSonstDisplayGrafik()
        ' A folder named by a fresh Guid keeps runs from sharing image files.
        Dim ordner As String = Path.Combine(Path.GetTempPath(), "kundendisplay-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ordner)
        ' With the current directory set to this folder, a missing image path shows
        ' displayGrafik.jpg from it; Finally restores the directory so later tests are not
        ' affected.
        Dim vorher As String = Environment.CurrentDirectory
        Try
            ' The two sizes differ, so the image size alone tells which file was loaded.
            Using bild As New Bitmap(30, 20), ersatz As New Bitmap(40, 10)
                bild.Save(Path.Combine(ordner, "bild.png"))
                ersatz.Save(Path.Combine(ordner, "displayGrafik.jpg"), Imaging.ImageFormat.Jpeg)
            End Using
            Starten(3)
            Anzeige.Grafik_Setzen(Path.Combine(ordner, "bild.png"))
            Assert.Equal(New Size(30, 20), Anzeige.KundenDisplay.PictureBoxGutenTag.Image.Size)

            Environment.CurrentDirectory = ordner
            Anzeige.Grafik_Setzen(Path.Combine(ordner, "fehlt.png"))
            Assert.Equal(New Size(40, 10), Anzeige.KundenDisplay.PictureBoxGutenTag.Image.Size)
        Finally
            Environment.CurrentDirectory = vorher
        End Try
    End Sub

    <Fact>
    Public Sub MitarbeiterNameSetzen_ZeigtDenNamen()
        Starten(3)
        Anzeige.MitarbeiterName_Setzen("Anna")
        Assert.Equal("Anna", Anzeige.KundenDisplay.LabelKundenGridMitarbeiterName.Text)
    End Sub

    <Fact>
    Public Sub NeuerAbverkauf_LeertDasGridUndZeigtNach30SekundenWillkommen()
        Starten(3)
        Anzeige.position("1", "1", "Brot", "2,50")
        ' Any position brings the grid in front of the welcome panel.
        Assert.False(WillkommenVorne())

        Anzeige.Neuer_Abverkauf()
        Assert.Empty(Zeilen())
        Assert.False(Anzeige.KundenDisplay.LabelKundenGridSummePreis.Visible)
        Assert.Equal("0,00", Anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)
        ' Welcome is still hidden at 25 s and must appear within 10 s more, so the 30 s switch is
        ' bracketed between 25 and 35 s.
        Warten(25000)
        Assert.False(WillkommenVorne())
        Warten(10000, AddressOf WillkommenVorne)
        Assert.True(WillkommenVorne())
    End Sub

    <Fact>
    Public Sub Position_NeuesteZeilenAufsteigendMitWaehrungUndSumme()
        Starten(3)
        Anzeige.position("1", "1", "Brot", "2,50")
        Anzeige.position("2", "1,5", "Milch", "1,20")
        Anzeige.position("3", "0,125", "Käse", "3,00")
        Anzeige.position("4", "2", "Saft", "1,00")
        ' Three rows show the three newest of four positions in ascending order; the total sums
        ' prices without quantity: 2,50 + 1,20 + 3,00 + 1,00 = 7,70.
        Assert.Equal({"1,50|Milch|1,20 EUR", "0,12500|Käse|3,00 EUR", "2,00000|Saft|1,00 EUR"}, Zeilen())
        Assert.Equal("7,70 EUR", Anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)

        ' A known position is replaced; a row without menge or preis stays out of grid and total.
        Anzeige.position("3", "1", "Käse", "6,00")
        Anzeige.position("5", "", "Hinweis", "")
        ' Replacing position 3 gives 7,70 − 3,00 + 6,00 = 10,70; position 3 was still visible, so
        ' no popup text was set.
        Assert.Equal({"1,50|Milch|1,20 EUR", "1,00000|Käse|6,00 EUR", "2,00000|Saft|1,00 EUR"}, Zeilen())
        Assert.Equal("10,70 EUR", Anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)
        Assert.Equal("", Anzeige.KundenDisplay.LabelNachricht.Text)
    End Sub

    <Fact>
    Public Sub Position_AenderungEinerVerdecktenZeileZeigtDasPopup()
        ' Two rows mean the third position pushes position 1 out of view.
        Starten(2)
        Anzeige.position("1", "1", "Brot", "2,50")
        Anzeige.position("2", "1", "Milch", "1,20")
        Anzeige.position("3", "1", "Saft", "1,00")
        Anzeige.position("1", "2", "Brot", "5,00")

        Dim popup As Panel = Anzeige.KundenDisplay.PanelPopUp
        Assert.Equal("Änderung!", Anzeige.KundenDisplay.LabelTitel.Text)
        ' The popup text is quantity, name and price separated by five spaces each.
        Assert.Equal("2     Brot     5,00", Anzeige.KundenDisplay.LabelNachricht.Text)
        Warten(5000, Function() popup.Location.Y > 0)
        Assert.True(popup.Location.Y > 0)
        ' The changed price counts in the total: 5,00 + 1,20 + 1,00 = 7,20.
        Assert.Equal("7,20 EUR", Anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)

        ' A change that comes while the popup slides out after its 10 s shows it again, for the full time.
        Warten(12000, Function() popup.Location.Y <= 0)
        Assert.True(popup.Location.Y <= 0)
        Anzeige.position("1", "3", "Brot", "7,50")
        Warten(2500)
        Assert.True(popup.Visible)
        Assert.Equal("3     Brot     7,50", Anzeige.KundenDisplay.LabelNachricht.Text)
    End Sub

    <Fact>
    Public Sub BezahlenUndGegeben_ZeigenPreisGegebenZurueck()
        ' The payment view fills three rows, so four leave room for Preis, Gegeben and Zurück.
        Starten(4)
        Anzeige.position("1", "1", "Brot", "2,50")
        Anzeige.position("2", "1", "Milch", "10,00")

        Anzeige.Bezahlen("12,50")
        Assert.Empty(Meldungen)
        ' Zurück is given minus price: 0,00 − 12,50 = −12,50, and after 20 it is 20,00 − 12,50 =
        ' 7,50.
        Assert.Equal({"Preis:||12,50", "Gegeben:||0,00", "Zurück:||-12,50"}, Zeilen())
        Anzeige.Gegeben("20")
        Assert.Equal({"Preis:||12,50", "Gegeben:||20,00", "Zurück:||7,50"}, Zeilen())

        ' Another total is reported, and the payment rows still show it.
        Anzeige.Bezahlen("13")
        ' 13 differs from the grid total 12,50; its message box is caught by Schliesser, so the
        ' wait ends once Meldungen is filled.
        Warten(500, Function() Meldungen.Count > 0)
        Assert.Single(Meldungen)
        Assert.Equal("Preis:||13,00", Zeilen()(0))
    End Sub

    <Fact>
    Public Sub BezahlvorgangAbbrechen_ZeigtWiederDieZeilen()
        Starten(3)
        Anzeige.position("1", "1", "Brot", "2,50")
        Anzeige.Bezahlen("2,50")
        Anzeige.Bezahlvorgang_Abbrechen()
        ' Cancelling payment brings back the article rows and the "Summe:" caption.
        Assert.Equal({"1,00000|Brot|2,50 EUR"}, Zeilen())
        Assert.Equal("Summe:", Anzeige.KundenDisplay.LabelKundenGridSumme.Text)
    End Sub

    <Fact>
    Public Sub BezahlVorgangAbgeschlossen_ZeigtNachZehnSekundenWillkommen()
        ' Without the seconds argument the welcome page returns after 10 s.
        Zeilenanzahl = 3
        ' Starten always passes a third argument, so the row count is set by hand and
        ' Initialisieren is called with two.
        Anzeige.Initialisieren(1, 3)
        Anzeige.position("1", "1", "Brot", "2,50")
        Anzeige.Bezahlen("2,50")
        Anzeige.BezahlVorgangAbgeschlossen()
        ' Welcome is still hidden at 8 s and must appear by 13 s, bracketing the 10 s default.
        Warten(8000)
        Assert.False(WillkommenVorne())
        Warten(5000, AddressOf WillkommenVorne)
        Assert.True(WillkommenVorne())
        ' The sale is reset for the next one: the sum and the payment rows are cleared.
        Warten(500)
        Assert.Equal("0,00", Anzeige.KundenDisplay.LabelKundenGridSummePreis.Text)
        Assert.Empty(Zeilen())
    End Sub

    <Fact>
    Public Sub Version_IstDieDerBibliothek()
        ' Version returns the version string of the assembly that holds CustomerDisplayController.
        Assert.Equal(GetType(CustomerDisplayController).Assembly.GetName().Version.ToString(), Anzeige.Version())
    End Sub
End Class
