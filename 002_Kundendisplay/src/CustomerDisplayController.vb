Public Class CustomerDisplayController

    Public KundenDisplay As Kundendisplay
    Private FirstStart As Boolean = True
    ''' <summary>
    ''' This is the number of visible grid rows, set by Initialisieren.
    ''' </summary>
    Private ANZAHLDERZEILEN As Integer

    ''' <summary>
    ''' Initialisieren resizes these arrays to the row count.
    ''' </summary>
    Private LabelArrayMenge(20) As Label
    Private LabelArrayArtikelname(20) As Label
    Private LabelArrayPreis(20) As Label

    Private ArrayMenge As New ArrayList
    Private ArrayArtikelname As New ArrayList
    Private ArrayPreis As New ArrayList
    Private ArrayDurchgestrichen As New ArrayList

    Private panelPopUp As Panel
    Private labelPopUp As Label
    ''' <summary>
    ''' Bezahlen sets this total and Gegeben reads it.
    ''' </summary>
    Private GESAMTPREISIntern As Double

    WithEvents TimerUhr As System.Timers.Timer
    WithEvents TimerStartDisplay As System.Timers.Timer
    WithEvents TimerPanelPopUp As System.Timers.Timer
    WithEvents TimerNeuerAbverkaufAbbruch As System.Timers.Timer

    Private SOLLAVIABLAU As System.Drawing.Color = System.Drawing.Color.FromArgb(2, 115, 195)
    Private SOLLAVIAGRAU As System.Drawing.Color = System.Drawing.Color.FromArgb(48, 48, 48)

    WithEvents BgwPanelPopUp As System.ComponentModel.BackgroundWorker
    Private PanelDirection As Boolean = True 'für den BacgroundWorker (BgwPanelPopUp)
    Public Waehrung As String
    Private Summe As Double = 0

    Private ReadOnly BelegFrage As String = "Möchten Sie einen Kassenbon?"

    Private ActiveDate As Integer
    Private ActiveTime As Integer

    ''' <summary>
    ''' All fields are text. position must parse as Integer, and menge and preis as Double in the
    ''' current culture.
    ''' </summary>
    Private Structure Artikel
        Dim position As String
        Dim menge As String
        Dim artikelname As String
        Dim preis As String
    End Structure

    Private ArtList As New List(Of Artikel)

    Public Sub position(position As String, menge As String, Artikelname As String, preis As String, Optional ByVal ShowPopUp As Boolean = True)
        ' Stopping this timer cancels a pending return to the welcome page after a payment.
        ' Stopping TimerNeuerAbverkaufAbbruch does the same after Neuer_Abverkauf.
        TimerStartDisplay.Stop()
        KundenDisplay.LabelKundenGridSumme.Text = "Summe:"
        KundenDisplay.PanelKundenGrid.BringToFront()
        KundenDisplay.LabelKundenGridSummePreis.Show()
        KundenDisplay.LabelKundenGridSumme.Show()
        TimerNeuerAbverkaufAbbruch.Stop()

        ' Entries are keyed by position: a known position replaces its entry and a new one is
        ' added. The sort that follows calls Integer.Parse on position, so it must be an integer
        ' text.
        If ArtList.Where(Function(art) art.position = position).Any = False Then
            Dim art As New Artikel
            art.position = position
            art.menge = menge
            art.artikelname = Artikelname
            art.preis = preis

            ArtList.Add(art)
        Else
            For i As Integer = 0 To ArtList.Count - 1
                If ArtList(i).position = position Then

                    Try
                        Dim art As Artikel
                        art.position = position
                        art.menge = menge
                        art.artikelname = Artikelname
                        art.preis = preis

                        ArtList(i) = art

                    Catch ex As Exception

                    End Try
                End If

            Next
        End If

        'Liste absteigend nach Position sortieren
        ArtList = ArtList.OrderByDescending(Function(a) Integer.Parse(a.position)).ToList

        ' The list is now sorted highest position first, so everything from index ANZAHLDERZEILEN
        ' onward is not shown in the grid. Example: 15 entries and 12 rows leave the three lowest
        ' positions hidden. The popup appears only when the changed position is one of those.
        If (ArtList.Count - ANZAHLDERZEILEN) > 0 And ShowPopUp = True Then 'Prüfen, ob sichtbar
            'letzter Eintrag als Popup anzeigen:
            '-Animation
            '-staccato-artig wird die neue Zeile sichtbar
            '-dannach wandert die Zeile nach oben, sodass sie im Grid verschwindet
            Dim l As List(Of Artikel)
            l = ArtList.Skip(ANZAHLDERZEILEN).ToList 'Einträge, die im Grid nicht mehr sichtbar sind

            If l.Where(Function(art) art.position = position).Any = True Then
                'PopUp Vorbereiten - stoppen, falls möglich
                KundenDisplay.LabelNachricht.Text = menge & "     " & Artikelname & "     " & preis
                ' This centres the message under the title. Example: a panel 960 wide and a label
                ' 400 wide give x = 280.
                KundenDisplay.LabelNachricht.Location = New Point(KundenDisplay.PanelPopUp.Width / 2 - KundenDisplay.LabelNachricht.Width / 2, KundenDisplay.LabelTitel.Height)

                ' True makes the worker slide the panel down into view.
                PanelDirection = True
                KundenDisplay.PanelPopUp.Show()
                KundenDisplay.PanelPopUp.BringToFront()

                If BgwPanelPopUp.IsBusy = False Then
                    BgwPanelPopUp.RunWorkerAsync()
                Else
                    'Timer deaktive (sieht totsächlich gut aus, wenn im Bacgroundworker zum "PanelDirection" das warten auf den Sprungbefehl behandelt wird)
                    TimerPanelPopUp.Stop()
                    PanelDirection = True
                    ' This runs without Sleep, so a panel that is still coming in or going out
                    ' jumps straight into view instead of sliding.
                    Do Until KundenDisplay.PanelPopUp.Location.Y > 0
                        KundenDisplay.PanelPopUp.Invoke(Sub() KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y + 1))
                    Loop
                End If

                ' This restarts the 10 s display time. When it elapses, the worker slides the
                ' panel back up.
                TimerPanelPopUp.Start()
            End If

        End If
        AnzeigeSchreiben()
    End Sub

    ''' <summary>
    ''' This runs on the worker thread, so every change to a control goes through Invoke. Going
    ''' down, the panel moves 1 px every 5 ms until its top is below 0. Example: a 100 px panel
    ''' starting at -100 needs about 0.5 s.
    ''' </summary>
    Private Sub BgwPanelPopUp_DoWork() Handles BgwPanelPopUp.DoWork
        If PanelDirection = True Then
            Do Until KundenDisplay.PanelPopUp.Location.Y > 0
                KundenDisplay.PanelPopUp.Invoke(Sub() KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y + 1))
                Threading.Thread.Sleep(5)
            Loop
            PanelDirection = False
        Else

            Do Until KundenDisplay.PanelPopUp.Location.Y < (0 - KundenDisplay.PanelPopUp.Height)
                ' PanelDirection is read on every step, so a new item, which sets it back to True,
                ' cuts the slide-out short.
                If PanelDirection = False Then
                    KundenDisplay.PanelPopUp.Invoke(Sub() KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.PanelPopUp.Location.X, KundenDisplay.PanelPopUp.Location.Y - 1))
                    Threading.Thread.Sleep(5)
                Else
                    Exit Do
                End If
            Loop

            ' Only a slide-out that ran to its end stops the timer and hides the panel; after an
            ' interrupted one the popup stays with the display time that the new item restarted.
            If PanelDirection = False Then
                TimerPanelPopUp.Stop()
                KundenDisplay.PanelPopUp.Invoke(Sub() KundenDisplay.PanelPopUp.Hide())
            End If
            PanelDirection = True
        End If
        ' CancelAsync throws InvalidOperationException unless WorkerSupportsCancellation is True,
        ' which Initialisieren sets.
        BgwPanelPopUp.CancelAsync()
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread pool thread and repeats every 10 s until the
    ''' worker stops it at the end of the slide-out. If the worker is still busy sliding in, this
    ''' tick starts nothing.
    ''' </summary>
    Private Sub TimerPanelPopUp_elapse() Handles TimerPanelPopUp.Elapsed
        'Stopp-Wert von 10 Sekunden zum Verschwinden

        'Panel auf und dann wieder zur Ursprungsposition
        'Händel: BgwPanelPopUp_DoWork
        PanelDirection = False
        If BgwPanelPopUp.IsBusy = False Then
            BgwPanelPopUp.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' This runs every second on a thread pool thread. Exceptions from Invoke are dropped, for
    ''' example before the handle exists or after the form is disposed.
    ''' </summary>
    Private Sub TimerUhr_elapse() Handles TimerUhr.Elapsed
        Try
            KundenDisplay.Invoke(Sub() KundenDisplay.LabelKundenGridDatum.Text = DateTime.Now.ToShortDateString)
        Catch ex As Exception

        End Try

        Try
            KundenDisplay.Invoke(Sub() KundenDisplay.LabelKundenGridUhrzeit.Text = DateTime.Now.ToShortTimeString)
        Catch ex As Exception
        End Try

        'Anzeige Aktualisieren
        Select Case ActiveDate
            ' ActiveDate and ActiveTime hold the welcome line (1 to 4) that shows the date or
            ' time, or 0 for none.
            Case 0 'nichts
            Case 1 'Zeile 1 ist Datum
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile1.Text = DateTime.Now.ToLongDateString)
                Catch ex As Exception
                End Try

            Case 2 'Zeile 2 ist Datum
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile2.Text = DateTime.Now.ToLongDateString)
                Catch ex As Exception
                End Try

            Case 3 'Zeile 3 ist Datum
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile3.Text = DateTime.Now.ToLongDateString)
                Catch ex As Exception
                End Try

            Case 4 'Zeile 4 ist Datum
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile4.Text = DateTime.Now.ToLongDateString)
                Catch ex As Exception
                End Try

        End Select

        Select Case ActiveTime
            Case 0 'nichts
            Case 1 'Zeile 1 ist Uhrzeit
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile1.Text = DateTime.Now.ToLongTimeString)
                Catch ex As Exception
                End Try

            Case 2 'Zeile 2 ist Uhrzeit
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile2.Text = DateTime.Now.ToLongTimeString)
                Catch ex As Exception
                End Try

            Case 3 'Zeile 3 ist Uhrzeit
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile3.Text = DateTime.Now.ToLongTimeString)
                Catch ex As Exception
                End Try

            Case 4 'Zeile 4 ist Uhrzeit
                Try
                    KundenDisplay.Invoke(Sub() KundenDisplay.LabelGutenTagZeile4.Text = DateTime.Now.ToLongTimeString)
                Catch ex As Exception
                End Try

        End Select
    End Sub

    ''' <summary>
    ''' Call this before any other member, because they all use KundenDisplay and the timers. It
    ''' acts only on the first call or after KundenDisplayBeenden. Bildschirmnummer counts from 1.
    ''' timeStartDisplay is taken as seconds, so 15 becomes 15000 ms.
    ''' </summary>
    Public Sub Initialisieren(Bildschirmnummer As Integer, ZeileAnzahl As Integer, Optional timeStartDisplay As Long = 10)
        'Das ist die 1. Sub... die immer als erstes ausgeführt werden muss! Somit lege ich gleich hier andere Aktionen fest

        If FirstStart = True Then

            KundenDisplay = New Kundendisplay


            TimerUhr = New Timers.Timer(1000)
            'TimerStartDisplay: Sekunden in Millisekunden umgerechnet
            'diesen Wert kann der Kunde selbst bestimmen.
            TimerStartDisplay = New Timers.Timer(timeStartDisplay * 1000)

            'Lösung Timer + BackgroundWorker; Kriterien: Kein abruptes Verschwinden und gleichzeitig kein Abfangen des Kunden, als die Anzeige wieder aufzunehmen.
            TimerPanelPopUp = New Timers.Timer(10000) 'Anzeigezeit Panel
            ' The 30 s limit after Neuer_Abverkauf before the welcome page returns.
            TimerNeuerAbverkaufAbbruch = New Timers.Timer(30000)
            BgwPanelPopUp = New System.ComponentModel.BackgroundWorker

            ' The grid gets exactly ZeileAnzahl rows. At least 1 is needed, because
            ' AllesAusrichten places the footer under the last row, and Bezahlen needs at least 3.
            ANZAHLDERZEILEN = ZeileAnzahl
            ReDim LabelArrayMenge(ANZAHLDERZEILEN - 1)
            ReDim LabelArrayArtikelname(ANZAHLDERZEILEN - 1)
            ReDim LabelArrayPreis(ANZAHLDERZEILEN - 1)

            BgwPanelPopUp.WorkerSupportsCancellation = True

            'TimerUhr - Aufruf Start
            TimerUhr.Start()


            'zur den gew. Bildschirm rüberholen und dabei die richtige Größe übernehmen
            'Abfrage, ob Bildschirm vorhanden ist
            Try
                ' A number outside Screen.AllScreens throws, and the catch falls back to the first
                ' screen. In both paths Size ends up as the screen's full width and height.
                KundenDisplay.Location = Screen.AllScreens(Bildschirmnummer - 1).Bounds.Location
                Dim ScreenWidth As Integer = Screen.AllScreens(Bildschirmnummer - 1).Bounds.Width
                Dim ScreenHeight As Integer = Screen.AllScreens(Bildschirmnummer - 1).Bounds.Height
                KundenDisplay.Size = New System.Drawing.Size(ScreenWidth, ScreenHeight)

            Catch ex As Exception
                MsgBox("Der angegebene Bildschirm ist nicht vorhanden. Das Kundendisplay  wird auf dem Bildschirm 1 angezeigt.")

                KundenDisplay.Location = Screen.AllScreens(0).Bounds.Location
                Dim ScreenWidth As Integer = Screen.AllScreens(0).Bounds.Width
                Dim ScreenHeight As Integer = Screen.AllScreens(0).Bounds.Height
                KundenDisplay.Size = New System.Drawing.Size(ScreenWidth, ScreenHeight)

            End Try

            KundenDisplay.PanelGutenTag.BringToFront()
            ' Show creates the window handle that the Invoke calls in AllesAusrichten and
            ' TimerUhr_elapse need.
            KundenDisplay.Show()

            'Alle Ausrichtungs- und Positionsangaben für alles festlegen.
            FirstStart = False

            AllesAusrichten()


            'Abfang da .MaximumSize.Height keine "Dynamic Resizing" kann, muss diese bei einem Neuen
            'aufruf von KundenDisplay aktualisiert werden!
            KundenDisplay.LabelGutenTagZeile1.MaximumSize = New System.Drawing.Size(KundenDisplay.Width, KundenDisplay.LabelGutenTagZeile1.Font.Height)
            KundenDisplay.LabelGutenTagZeile2.MaximumSize = New System.Drawing.Size(KundenDisplay.Width, KundenDisplay.LabelGutenTagZeile2.Font.Height)
            KundenDisplay.LabelGutenTagZeile3.MaximumSize = New System.Drawing.Size(KundenDisplay.Width, KundenDisplay.LabelGutenTagZeile3.Font.Height)
            KundenDisplay.LabelGutenTagZeile4.MaximumSize = New System.Drawing.Size(KundenDisplay.Width, KundenDisplay.LabelGutenTagZeile4.Font.Height)


        End If
    End Sub

    ''' <summary>
    ''' With no arguments this does the full layout and creates and adds new grid labels, so it may
    ''' run only once per Initialisieren. NurLabelKundenGrid True only moves the footer labels, and
    ''' LabelsGutenTag True only moves the welcome lines.
    ''' </summary>
    Private Sub AllesAusrichten(Optional ByVal LabelsGutenTag As Boolean = False, Optional ByVal NurLabelKundenGrid As Boolean = False)
        'Hier werden alle Ausrichtungen festgelegt.
        TimerUhr_elapse()
        'TimerUhr_elapse() wird hier nur aufgerufen, da alle Texte und Ausrichtungen bei jedem neuen Aufruf aufgefrischt werden
        'und die "Invoke" gleich am Anfang funktionieren muss.


        'Nur Elemente in einer von 2 Gruppen, nicht beides zusammen
        If LabelsGutenTag = False Then 'ST- Startdisplay Argument
            If NurLabelKundenGrid = False Then 'ST- Ausgerichtet nur LabelKundenGrid

                'LabelTitel
                KundenDisplay.LabelTitel.Font = New Font("Verdana", KundenDisplay.Height / 25)

                'LabelNachricht
                KundenDisplay.LabelNachricht.Font = New Font("Verdana", KundenDisplay.Height / 40)

                'LabelTitel Text:
                KundenDisplay.LabelTitel.Text = "Änderung!"

                KundenDisplay.PanelPopUp.Size = New System.Drawing.Size(KundenDisplay.Width / 2, KundenDisplay.LabelTitel.Height + KundenDisplay.LabelNachricht.Height)
                KundenDisplay.LabelTitel.Location = New Point(KundenDisplay.PanelPopUp.Width / 2 - KundenDisplay.LabelTitel.Width / 2, 0)


                ' The panel starts fully above the top edge (Y = -Height), and the worker slides
                ' it down from there.
                KundenDisplay.PanelPopUp.Location = New Point(KundenDisplay.Width / 2 - KundenDisplay.PanelPopUp.Width / 2, (0 - KundenDisplay.PanelPopUp.Height))

                'PanelKundenGridLogo figgt sich oben am Rand an
                KundenDisplay.PanelKundenGridLogo.Size = New System.Drawing.Size(KundenDisplay.Width, KundenDisplay.Height / 10)

                'LabelKundenGridMitarbeiter linkst unten
                'Größe + Schrift
                KundenDisplay.LabelKundenGridMitarbeiter.Invoke(Sub() KundenDisplay.LabelKundenGridMitarbeiter.Font = New Font("Verdana", KundenDisplay.Height / 30))

                'LabelKundenGridMitarbeiterName dran an LabelKundenGridMitarbeiter
                'Nur Schrift setzen
                KundenDisplay.LabelKundenGridMitarbeiterName.Font = New Font("Verdana", KundenDisplay.Height / 30)

                'LabelKundenGridDatum + LabelKundenGridUhrzeit unter dem letzen Eintrag
                'Nur Schrift setzen
                KundenDisplay.LabelKundenGridDatum.Font = New Font("Verdana", KundenDisplay.Height / 20)
                KundenDisplay.LabelKundenGridUhrzeit.Font = New Font("Verdana", KundenDisplay.Height / 20)

                'LabelKundenGridSumme + LabelKundenGridSummePreis a.) links unten und b.) rechts unten (Standard)
                'Nur Schrift setzen
                KundenDisplay.LabelKundenGridSumme.Font = New Font("Verdana", KundenDisplay.Height / 20)
                KundenDisplay.LabelKundenGridSummePreis.Font = New Font("Verdana", KundenDisplay.Height / 20)

                'PanelKundenGrid:
                'Hier ist die Ausrichtung von Anfang an wichtig, da alle die wichtigsten Angaben von der Position
                'der Elemente ausgehen.

                Dim index As Integer = 0


                ' The order per row matters. The name label takes its X from LabelArrayMenge(i)
                ' and its font from LabelArrayMenge(0), and the price label takes its X from the
                ' name label.
                While index <= ANZAHLDERZEILEN - 1

                    LabelMengeErstellen(index)
                    LabelArtikelnameErstellen(index)
                    LabelPreisErstellen(index)

                    index += 1
                End While

                For Each lb In LabelArrayMenge
                    lb.Hide()
                Next
                For Each lb In LabelArrayArtikelname
                    lb.Hide()
                Next
                For Each lb In LabelArrayPreis
                    lb.Hide()
                Next

                KundenDisplay.LabelGutenTagZeile1.Font = New Font("Verdana", KundenDisplay.Height / 12)
                KundenDisplay.LabelGutenTagZeile2.Font = New Font("Verdana", KundenDisplay.Height / 20)
                KundenDisplay.LabelGutenTagZeile3.Font = New Font("Verdana", KundenDisplay.Height / 20)
                KundenDisplay.LabelGutenTagZeile4.Font = New Font("Verdana", KundenDisplay.Height / 20)

                KundenDisplay.LabelGutenTagZeile1.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile1.Width / 2, KundenDisplay.PanelGutenTag.Height / 4 - KundenDisplay.LabelGutenTagZeile1.Height)
                KundenDisplay.LabelGutenTagZeile2.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile2.Width / 2, KundenDisplay.PanelGutenTag.Height / 3)
                KundenDisplay.LabelGutenTagZeile3.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile3.Width / 2, KundenDisplay.LabelGutenTagZeile2.Location.Y + KundenDisplay.LabelGutenTagZeile3.Height)
                KundenDisplay.LabelGutenTagZeile4.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile4.Width / 2, KundenDisplay.LabelGutenTagZeile3.Location.Y + KundenDisplay.LabelGutenTagZeile4.Height)

            End If  'FF- Ausgerichtet nur LabelKundenGrid True

            'Elemente, die immer ausgerichtet werden sollen und sowohl im Start- als auch neuen Display "immer" gebraucht/angezeigt werden.

            'KundenDisplay.LabelKundenGrid___ (LabelKundenGridMitarbeiter,LabelKundenGridMitarbeiterName,LabelKundenGridDatum,LabelKundenGridUhrzeit,LabelKundenGridSumme,LabelKundenGridSummePreis)
            'Wird erst nachdem das letztes Label erstellt wurde erstellen, da diese an das letztes Feld der Gridgesetzt werden.
            KundenDisplay.Invoke(Sub() KundenDisplay.LabelKundenGridMitarbeiter.Location = New Point(0, KundenDisplay.PanelKundenGridLogo.Height))
            KundenDisplay.LabelKundenGridMitarbeiterName.Location = New Point(KundenDisplay.LabelKundenGridMitarbeiter.Width, KundenDisplay.PanelKundenGridLogo.Height)

            ' The footer sits directly under the last grid row, so this must come after the grid
            ' labels are created.
            KundenDisplay.LabelKundenGridDatum.Location = New Point(0, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)
            KundenDisplay.LabelKundenGridUhrzeit.Location = New Point(KundenDisplay.LabelKundenGridDatum.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)

            KundenDisplay.LabelKundenGridSummePreis.Location = New Point(KundenDisplay.Width - KundenDisplay.LabelKundenGridSummePreis.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)
            KundenDisplay.LabelKundenGridSumme.Location = New Point(KundenDisplay.LabelKundenGridSummePreis.Location.X - KundenDisplay.LabelKundenGridSumme.Width, LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Location.Y + LabelArrayArtikelname(LabelArrayArtikelname.Length - 1).Height)

        Else 'LabelsGutenTag True
            'Wird bei jeder Änderung eines Labels aufgerufen!
            'LabelGutenTagZeile(1,2,3,4) die Zeilen werden ggf. verschoben.

            KundenDisplay.LabelGutenTagZeile1.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile1.Width / 2, KundenDisplay.PanelGutenTag.Height / 4 - KundenDisplay.LabelGutenTagZeile1.Height)
            KundenDisplay.LabelGutenTagZeile2.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile2.Width / 2, KundenDisplay.PanelGutenTag.Height / 3)
            KundenDisplay.LabelGutenTagZeile3.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile3.Width / 2, KundenDisplay.LabelGutenTagZeile2.Location.Y + KundenDisplay.LabelGutenTagZeile2.Height)
            KundenDisplay.LabelGutenTagZeile4.Location = New Point(KundenDisplay.PanelGutenTag.Width / 2 - KundenDisplay.LabelGutenTagZeile4.Width / 2, KundenDisplay.LabelGutenTagZeile3.Location.Y + KundenDisplay.LabelGutenTagZeile3.Height)

        End If  'F2- LabelsGutenTag Argument
    End Sub

    ''' <summary>
    ''' Row height is the grid height left after the logo, staff label and sum label, divided by the
    ''' row count. Example: 1080 - 108 - 40 - 60 = 872, and 872 / 12 is about 72.7, which gives 73
    ''' px and a font of about 14.6 pt. The widths 1/6 + 7/12 + 1/4 add up to the full grid width.
    ''' </summary>
    Private Sub LabelPreisErstellen(i As Integer)
        'Für die einfachekeit wird angenommen, der Preis soll rechtsbündig ausgerichtet sein.

        LabelArrayPreis(i) = New Label
        With LabelArrayPreis(i)
            'Variable für Preis
            .Name = "LabelPreis" & i

            .Size = New System.Drawing.Size(KundenDisplay.PanelKundenGrid.Width * 0.25, (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
            .Font = New Font("Verdana", LabelArrayPreis(i).Size.Height / 5)

            'Ausrichtung und Farben
            .TextAlign = ContentAlignment.MiddleRight
            .ForeColor = Color.White
        End With

        If i = 0 Then
            LabelArrayPreis(i).Location = New Point(LabelArrayArtikelname(i).Width + LabelArrayArtikelname(i).Location.X, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayPreis(i).Location = New Point(LabelArrayArtikelname(i).Width + LabelArrayArtikelname(i).Location.X, LabelArrayPreis(i - 1).Location.Y + LabelArrayPreis(i - 1).Height)
        End If

        ' Even rows are blue and odd rows are grey, in all three columns.
        If i Mod 2 = 0 Then
            LabelArrayPreis(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayPreis(i).BackColor = SOLLAVIAGRAU
        End If

        'Einfügen ins Grid
        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayPreis(i))

    End Sub


    Private Sub LabelArtikelnameErstellen(i As Integer)
        LabelArrayArtikelname(i) = New Label

        With LabelArrayArtikelname(i)
            'Variable für Artikelname
            .Name = "LabelArtikelname" & i

            .Size = New System.Drawing.Size(KundenDisplay.PanelKundenGrid.Width * (7 / 12), (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
            ' This copies the font of the first quantity label, so that label must already exist.
            .Font = New Font("Verdana", LabelArrayMenge(0).Font.Size)

            'Ausrichtung und Farben
            .FlatStyle = FlatStyle.Flat
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = Color.White

            ' Long article names are cut off with an ellipsis instead of wrapping.
            .AutoEllipsis = True
        End With

        If i = 0 Then
            LabelArrayArtikelname(i).Location = New Point(LabelArrayMenge(i).Width, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayArtikelname(i).Location = New Point(LabelArrayMenge(i).Width, LabelArrayArtikelname(i - 1).Location.Y + LabelArrayArtikelname(i - 1).Height)
        End If

        If i Mod 2 = 0 Then
            LabelArrayArtikelname(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayArtikelname(i).BackColor = SOLLAVIAGRAU
        End If

        'Einfügen ins Grid
        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayArtikelname(i))
    End Sub

    Private Sub LabelMengeErstellen(i As Integer)
        LabelArrayMenge(i) = New Label
        With LabelArrayMenge(i)
            .Name = "Label" & i

            .Size = New System.Drawing.Size(KundenDisplay.PanelKundenGrid.Width / 6, (KundenDisplay.PanelKundenGrid.Height - KundenDisplay.PanelKundenGridLogo.Height - KundenDisplay.LabelKundenGridMitarbeiter.Height - KundenDisplay.LabelKundenGridSumme.Height) / ANZAHLDERZEILEN)
            .Font = New Font("Verdana", LabelArrayMenge(i).Size.Height / 5)

            'Ausrichtung und Farben
            .TextAlign = ContentAlignment.MiddleRight
            .ForeColor = Color.White
        End With

        If i = 0 Then
            LabelArrayMenge(i).Location = New Point(0, KundenDisplay.PanelKundenGridLogo.Height + KundenDisplay.LabelKundenGridMitarbeiter.Height)
        Else
            LabelArrayMenge(i).Location = New Point(0, LabelArrayMenge(i - 1).Location.Y + LabelArrayMenge(i - 1).Height)
        End If

        If i Mod 2 = 0 Then
            LabelArrayMenge(i).BackColor = SOLLAVIABLAU
        Else
            LabelArrayMenge(i).BackColor = SOLLAVIAGRAU
        End If

        'Einfügen ins Grid
        KundenDisplay.PanelKundenGrid.Controls.Add(LabelArrayMenge(i))
    End Sub


    ''' <summary>
    ''' Stopping the timer here makes this fire only once per Neuer_Abverkauf, since the timer would
    ''' otherwise repeat.
    ''' </summary>
    Private Sub TimerNeuerAbverkaufAbbruch_elapsed() Handles TimerNeuerAbverkaufAbbruch.Elapsed
        KundenDisplay.PanelGutenTag.Invoke(Sub() KundenDisplay.PanelGutenTag.BringToFront())
        TimerNeuerAbverkaufAbbruch.Stop()
    End Sub

    ''' <summary>
    ''' The labels are not cleared while TimerStartDisplay is running, so the payment screen stays
    ''' until the welcome page returns.
    ''' </summary>
    Public Sub Neuer_Abverkauf()
        'Alle Elemente löschen und eine neue Liste erstellen
        If TimerStartDisplay.Enabled = False Then 'ST - Wird der StartDisplay nicht gestartet, reinigen der Liste ausführen
            For Each lb In LabelArrayMenge
                lb.Text = ""
                lb.Hide()
            Next
            For Each lb In LabelArrayArtikelname
                lb.Text = ""
                lb.Hide()
            Next
            For Each lb In LabelArrayPreis
                lb.Text = ""
                lb.Hide()
            Next

        End If  'FF - Wird der StartDisplay nicht gestartet, reinigen der Liste ausführen

        KundenDisplay.LabelKundenGridSumme.Hide()
        KundenDisplay.LabelKundenGridSummePreis.Hide()

        ArtList.Clear()

        KundenDisplay.LabelKundenGridSummePreis.Text = "0,00"
        ' If no item arrives within 30 s, the welcome page comes back.
        TimerNeuerAbverkaufAbbruch.Start()
    End Sub


    ''' <summary>
    ''' ArtList is sorted by position, highest first, so Take picks the newest ANZAHLDERZEILEN
    ''' entries and Reverse puts them back in ascending order, with the newest on the bottom row.
    ''' Example: positions 1 to 15 with 12 rows show 4 to 15, row 0 is 4 and row 11 is 15. Entries
    ''' with an empty menge or preis are left out here and in the total.
    ''' </summary>
    Private Sub AnzeigeSchreiben()
        Summe = 0
        Dim LastItems As IEnumerable(Of Artikel) = ArtList.Where(Function(a) a.menge <> "" And a.preis <> "").Take(ANZAHLDERZEILEN).Reverse

        For i As Integer = 0 To LastItems.Count - 1
            Dim vbmenge As String = ""
            Dim vbArtikelname As String = ""
            Dim vbpreis As String = ""

            vbmenge = LastItems.Select(Function(po) po.menge.ToString).ElementAtOrDefault(i).ToString
            Try
                vbArtikelname = LastItems.Select(Function(po) po.artikelname.ToString).ElementAtOrDefault(i).ToString
            Catch ex As Exception
            End Try
            vbpreis = LastItems.Select(Function(po) po.preis.ToString).ElementAtOrDefault(i).ToString

            LabelArrayArtikelname(i).Text = vbArtikelname

            ' The number of decimals shown depends on the digits after the comma in the text
            ' passed in. Example: "1,5" gives "1,50" and "0,125" gives "0,12500". Without a comma,
            ' index 1 does not exist and the catch shows five places, so "2" becomes "2,00000".
            ' The split assumes the comma is the decimal separator of the culture that
            ' Double.Parse uses.
            Dim MengeTeile() As String = vbmenge.Split(",")
            Try

                If MengeTeile(1).Count > 2 Then
                    LabelArrayMenge(i).Text = Format(Double.Parse(vbmenge), "##,##0.00000")
                Else
                    LabelArrayMenge(i).Text = Format(Double.Parse(vbmenge), "##,##0.00")
                End If

            Catch ex As Exception
                LabelArrayMenge(i).Text = Format(Double.Parse(vbmenge), "##,##0.00000")
            End Try

            LabelArrayPreis(i).Text = Format(Double.Parse(vbpreis), "##,##0.00") & " " & Waehrung

            LabelArrayMenge(i).Show()
            LabelArrayArtikelname(i).Show()
            LabelArrayPreis(i).Show()

            LabelArrayPreis(i).TextAlign = ContentAlignment.MiddleRight

        Next

        'Momentane Summe Rechnen + anzeigen
        Summe = ArtList.Where(Function(a) a.menge <> "" And a.preis <> "").Sum(Function(po) Double.Parse(po.preis))

        ' Each preis is added as it is and is never multiplied by menge, so preis counts as the
        ' line total. Summe is kept for the check in Bezahlen.
        KundenDisplay.LabelKundenGridSummePreis.Text = Format(Summe, "##,##0.00") & " " & Waehrung
        ' Re-anchoring after each text change keeps the right edge at the form's right edge, with
        ' "Summe:" directly to its left.
        KundenDisplay.LabelKundenGridSummePreis.Location = New Point(KundenDisplay.Width - KundenDisplay.LabelKundenGridSummePreis.Width, KundenDisplay.LabelKundenGridSummePreis.Location.Y)
        KundenDisplay.LabelKundenGridSumme.Location = New Point(KundenDisplay.LabelKundenGridSummePreis.Location.X - KundenDisplay.LabelKundenGridSumme.Width, KundenDisplay.LabelKundenGridSumme.Location.Y)

        'Problem: Die Summen Zeile wächst auf zwei, was nicht gewollt ist; deshalb kleinere Schrift
        If KundenDisplay.LabelKundenGridSumme.Location.X < KundenDisplay.LabelKundenGridUhrzeit.Location.X + KundenDisplay.LabelKundenGridUhrzeit.Width Then
            Dim newkleinereSCHRIFT As New Font("Verdana", KundenDisplay.Height / 25)
            KundenDisplay.LabelKundenGridSumme.Font = newkleinereSCHRIFT
            KundenDisplay.LabelKundenGridDatum.Font = newkleinereSCHRIFT
            KundenDisplay.LabelKundenGridUhrzeit.Font = newkleinereSCHRIFT
            KundenDisplay.LabelKundenGridSummePreis.Font = newkleinereSCHRIFT
            AllesAusrichten(False, True)
        End If

        'alle untere Felder verstecken
        For i As Integer = LastItems.Count() To ANZAHLDERZEILEN - 1
            LabelArrayMenge(i).Hide()
            LabelArrayArtikelname(i).Hide()
            LabelArrayPreis(i).Hide()
        Next
    End Sub

    ''' <summary>
    ''' The grand total is parsed with the current culture and checked against Summe from the last
    ''' AnzeigeSchreiben. A difference only shows a warning and the payment screen is still built.
    ''' Rows 0 to 2 of the grid are reused for price, amount given and change.
    ''' </summary>
    Public Sub Bezahlen(gesamtpreis As String)
        Dim bildschirm_gesamt As Double = Double.Parse(gesamtpreis)
        Dim diff As Double = bildschirm_gesamt - Summe
        If Math.Abs(diff) > 0.000001 Then 'Problem, wir haben inkonsistenz, der summen, diese sind auf der 6. Ziffer nach dem Komma unterschiedlich
            MsgBox("Summen stimmen nicht überein. Bitte überprüfen Sie die Ergebnisse. Gesamtpreis/Summe: " & gesamtpreis.ToString & " / " & Summe.ToString)
        End If

        'Preis  |  100,- Euro
        'Gegeben| 1000,- Euro
        'Zurück | 900,- Eur

        'Label                      Preis      Gegeben     Zurück
        'LabelArrayMenge(i)         Preis      Gegeben     Zurück
        'LabelArrayArtikelname(i)                          
        'LabelArrayPreis(i)          100        1000        900

        GESAMTPREISIntern = gesamtpreis

        ' This must run after GESAMTPREISIntern is set. Until the real amount arrives it shows 0
        ' given and the negative total as change, so 12,50 shows "-12,50".
        Gegeben(0)

        LabelArrayMenge(0).Text = "Preis:"
        LabelArrayMenge(1).Text = "Gegeben:"
        LabelArrayMenge(2).Text = "Zurück:"

        LabelArrayPreis(0).Text = Format(bildschirm_gesamt, "##,##0.00")

        'Felder Verstecken index 3 Arraysize -1

        For i As Integer = 3 To ANZAHLDERZEILEN - 1
            LabelArrayMenge(i).Hide()
            LabelArrayArtikelname(i).Hide()
            LabelArrayPreis(i).Hide()
        Next

        'Das wird nicht über die alles ausrichten gemacht... es würde eine riesen Wust an Code der Befehl
        'Bezahlen bedeuten... Ich biete hier deshalb nur "Oma Lösung" an
        For i As Integer = 0 To 2
            LabelArrayMenge(i).Show()

            LabelArrayArtikelname(i).Show()
            LabelArrayArtikelname(i).Text = ""

            LabelArrayPreis(i).Show()
            LabelArrayPreis(i).TextAlign = ContentAlignment.MiddleRight

        Next
    End Sub

    ''' <summary>
    ''' The change is the amount given minus the total from the last Bezahlen. Example: 20 - 12,50
    ''' gives "7,50".
    ''' </summary>
    Public Sub Gegeben(gegeben As String)


        Dim gegeben_bildschirm As Double = Double.Parse(gegeben)

        LabelArrayPreis(1).Text = Format(gegeben_bildschirm, "##,##0.00")
        LabelArrayPreis(2).Text = Format(gegeben_bildschirm - GESAMTPREISIntern, "##,##0.00")

    End Sub

    ''' <summary>
    ''' When this timer elapses, TimerStartDisplay_Elapsed shows the welcome page and resets the
    ''' sale.
    ''' </summary>
    Public Sub BezahlVorgangAbgeschlossen()
        TimerStartDisplay.Start()
    End Sub

    ''' <summary>
    ''' This runs on a thread pool thread, so the sale is reset on the form's thread.
    ''' </summary>
    Private Sub TimerStartDisplay_Elapsed() Handles TimerStartDisplay.Elapsed
        'Timer wird vor Neuer_Abverkauf gestoppt, sonst bleiben die Zeilen stehen
        TimerStartDisplay.Stop()
        KundenDisplay.PanelGutenTag.Invoke(Sub() KundenDisplay.PanelGutenTag.BringToFront())
        KundenDisplay.Invoke(Sub() Neuer_Abverkauf())
    End Sub

    Public Sub MitarbeiterName_Setzen(mitarbeiter As String)
        'Mitarbeiternamen nach einer Anmeldung an der Kasse neu setzen
        KundenDisplay.LabelKundenGridMitarbeiterName.Text = mitarbeiter
    End Sub

    ''' <summary>
    ''' Befehl "D" puts the date and "U" the time on the line, and TimerUhr rewrites it every
    ''' second. "T" sets fixed text, and empty text hides the line. Schriftgröße 9999 selects
    ''' Verdana sized to the form height and ignores Schriftart. A line holds at most one of date
    ''' and time, because claiming one releases the other on the same line.
    ''' </summary>
    Public Sub Texte_Setzen(Zeilennummer As Integer, Befehl As String, Text As String, Optional Schriftart As String = "Verdana", Optional Schriftgröße As Integer = 9999)
        Select Case Zeilennummer
            Case 1
                'Größe der Schrift
                If Schriftgröße = 9999 Then
                    KundenDisplay.LabelGutenTagZeile1.Font = New Font("Verdana", KundenDisplay.Height / 12)
                Else
                    KundenDisplay.LabelGutenTagZeile1.Font = New Font(Schriftart, Schriftgröße)
                End If

                KundenDisplay.LabelGutenTagZeile1.Visible = True
                Select Case Befehl
                    Case "D" 'Datum
                        If ActiveTime = 1 Then 'Prüfen, ob Uhrzzeit eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        ActiveDate = 1

                    Case "U" 'Uhrzeit
                        If ActiveDate = 1 Then 'Prüfen, ob Datum eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveDate = 0 'Deaktivieren der Datumszeile

                        End If
                        ActiveTime = 1

                    Case "T" 'Nur Text
                        If ActiveTime = 1 Then 'Es gibt nur einen Text zu einem Feld; entweder Datum oder Uhrzeit
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        If ActiveDate = 1 Then
                            ActiveDate = 0 'Deaktivieren der Datumszeile
                        End If
                        KundenDisplay.LabelGutenTagZeile1.Text = Text
                        If Text = "" Then 'Wird "" ausgelesen dann ist die Zeile unsichtbar
                            KundenDisplay.LabelGutenTagZeile1.Visible = False
                        End If

                End Select

            Case 2
                'Größe der Schrift
                If Schriftgröße = 9999 Then
                    KundenDisplay.LabelGutenTagZeile2.Font = New Font("Verdana", KundenDisplay.Height / 20)
                Else
                    KundenDisplay.LabelGutenTagZeile2.Font = New Font(Schriftart, Schriftgröße)
                End If

                KundenDisplay.LabelGutenTagZeile2.Visible = True
                Select Case Befehl
                    Case "D" 'Datum
                        If ActiveTime = 2 Then 'Prüfen, ob Uhrzzeit eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        ActiveDate = 2

                    Case "U" 'Uhrzeit
                        If ActiveDate = 2 Then 'Prüfen, ob Datum eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveDate = 0 'Deaktivieren der Datumszeile

                        End If
                        ActiveTime = 2

                    Case "T" 'Nur Text
                        If ActiveTime = 2 Then 'Es gibt nur einen Text zu einem Feld; entweder Datum oder Uhrzeit
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        If ActiveDate = 2 Then
                            ActiveDate = 0 'Deaktivieren der Datumszeile
                        End If
                        KundenDisplay.LabelGutenTagZeile2.Text = Text

                        If Text = "" Then 'Wird "" ausgelesen dann ist die Zeile unsichtbar
                            KundenDisplay.LabelGutenTagZeile2.Visible = False
                        End If
                End Select

            Case 3
                'Größe der Schrift
                If Schriftgröße = 9999 Then
                    KundenDisplay.LabelGutenTagZeile3.Font = New Font("Verdana", KundenDisplay.Height / 20)
                Else
                    KundenDisplay.LabelGutenTagZeile3.Font = New Font(Schriftart, Schriftgröße)
                End If

                KundenDisplay.LabelGutenTagZeile3.Visible = True
                Select Case Befehl
                    Case "D" 'Datum
                        If ActiveTime = 3 Then 'Prüfen, ob Uhrzzeit eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        ActiveDate = 3

                    Case "U" 'Uhrzeit
                        If ActiveDate = 3 Then 'Prüfen, ob Datum eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveDate = 0 'Deaktivieren der Datumszeile

                        End If
                        ActiveTime = 3

                    Case "T" 'Nur Text
                        If ActiveTime = 3 Then 'Es gibt nur einen Text zu einem Feld; entweder Datum oder Uhrzeit
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        If ActiveDate = 3 Then
                            ActiveDate = 0 'Deaktivieren der Datumszeile
                        End If
                        KundenDisplay.LabelGutenTagZeile3.Text = Text

                        If Text = "" Then 'Wird "" ausgelesen dann ist die Zeile unsichtbar
                            KundenDisplay.LabelGutenTagZeile3.Visible = False
                        End If
                End Select

            Case 4
                'Größe der Schrift
                If Schriftgröße = 9999 Then
                    KundenDisplay.LabelGutenTagZeile4.Font = New Font("Verdana", KundenDisplay.Height / 20)
                Else
                    KundenDisplay.LabelGutenTagZeile4.Font = New Font(Schriftart, Schriftgröße)
                End If

                KundenDisplay.LabelGutenTagZeile4.Visible = True
                Select Case Befehl
                    Case "D" 'Datum
                        If ActiveTime = 4 Then 'Prüfen, ob Uhrzzeit eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        ActiveDate = 4

                    Case "U" 'Uhrzeit
                        If ActiveDate = 4 Then 'Prüfen, ob Datum eingetragen ist damit allerdings nicht die eigene Anzeige aktualisiert wird.
                            ActiveDate = 0 'Deaktivieren der Datumszeile

                        End If
                        ActiveTime = 4

                    Case "T" 'Nur Text
                        If ActiveTime = 4 Then 'Es gibt nur einen Text zu einem Feld; entweder Datum oder Uhrzeit
                            ActiveTime = 0 'Deaktivieren der Uhrenzeile
                        End If
                        If ActiveDate = 4 Then
                            ActiveDate = 0 'Deaktivieren der Datumszeile
                        End If
                        KundenDisplay.LabelGutenTagZeile4.Text = Text

                        If Text = "" Then 'Wird "" ausgelesen dann ist die Zeile unsichtbar
                            KundenDisplay.LabelGutenTagZeile4.Visible = False
                        End If
                End Select

        End Select
        ' Changing the font or text changes label sizes, so the welcome lines are centred again.
        AllesAusrichten(True, False)
    End Sub


    ''' <summary>
    ''' This resets FirstStart so that Initialisieren builds everything again. Until then no other
    ''' member may be called.
    ''' </summary>
    Public Sub KundenDisplayBeenden()

        FirstStart = True
        TimerUhr.Stop()
        TimerUhr.Dispose()

        TimerStartDisplay.Stop()
        TimerStartDisplay.Dispose()

        TimerPanelPopUp.Stop()
        TimerPanelPopUp.Dispose()

        TimerNeuerAbverkaufAbbruch.Stop()
        TimerNeuerAbverkaufAbbruch.Dispose()

        BgwPanelPopUp.WorkerSupportsCancellation = True
        BgwPanelPopUp.CancelAsync()
        BgwPanelPopUp.Dispose()

        KundenDisplay.Dispose()
    End Sub

    ''' <summary>
    ''' This returns the version of the assembly that contains this class.
    ''' </summary>
    Public Function Version()
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    ''' <summary>
    ''' This rebuilds the grid from ArtList and overwrites the three payment rows.
    ''' </summary>
    Public Sub Bezahlvorgang_Abbrechen()
        KundenDisplay.LabelKundenGridSumme.Text = "Summe:"
        AnzeigeSchreiben()
    End Sub

    ''' <summary>
    ''' If the file cannot be loaded, displayGrafik.jpg in the process working directory is tried
    ''' next. If that fails too, the current image stays.
    ''' </summary>
    Public Sub Grafik_Setzen(grafik As String)
        Dim vorher As Image = KundenDisplay.PictureBoxGutenTag.Image
        Try
            KundenDisplay.PictureBoxGutenTag.Image = System.Drawing.Bitmap.FromFile(grafik)
        Catch ex As Exception
            Try
                KundenDisplay.PictureBoxGutenTag.Image = System.Drawing.Bitmap.FromFile(IO.Path.Combine(System.Environment.CurrentDirectory, "displayGrafik.jpg"))
            Catch
            End Try
        End Try
        ' The replaced image is released at once, with its file.
        If vorher IsNot Nothing AndAlso vorher IsNot KundenDisplay.PictureBoxGutenTag.Image Then vorher.Dispose()
    End Sub


End Class
