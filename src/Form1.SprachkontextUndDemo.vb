' Assigns a language to each sentence from its scores and its neighbours, writes a report of those
' choices, opens the camera preview, applies the UI culture, and runs a time-limited demo plus a
' registry licence check. AktualisiereSatzSprachenMitKontext fills the shared satzSprachen list
' one-to-one with saetze in three passes. ZeigeSprachAnalyseTest only reads that list, so it
' belongs after an update. Demo state lives in the demo file, the HKCU\Software\LISA6 key and
' three date fields. InitialisiereDemo creates or restores the file, LadeDemoDaten loads the
' fields from it, and PruefeDemoZeit checks the clock against them and moves the last valid start
' forward in both stores.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Eigenschaften"

    ' aus Datei geladene Demo-Daten
#End Region

    Private Class ADFSeite
        Public Property Index As Integer
        Public Property Text As String
        Public Property Sprache As String
        Public Property Rotation As Windows.Graphics.Imaging.BitmapRotation
        Public Property UebersetzungGeprueft As Boolean = False
    End Class

    Private Class ADFScanAuftrag
        Public Property Index As Integer   ' Seiten-Index oder Scan-Reihenfolge
        Public Property Datei As String    ' gespeicherter Dateipfad
    End Class
    Private Class UebersetzungsAuftrag
        Public Property SeitenIndex As Integer
        Public Property Sprache As String
        Public Property Text As String  ' übersetzter Text dieses Abschnitts
    End Class

    ''' <summary>
    ''' Section of text to speak, with its position in the source text, its page and sentence, and
    ''' whether it is a quotation; every property has an empty, zero or False default, so Text is
    ''' never Nothing on a new instance.
    ''' </summary>
    Private Class SprechAbschnitt
        Public Property Text As String = ""
        Public Property Sprache As String = ""

        Public Property StartPosition As Integer = 0
        Public Property Laenge As Integer = 0

        Public Property SeitenIndex As Integer = 0
        Public Property SatzIndex As Integer = 0

        Public Property IstZitat As Boolean = False
    End Class
    Private Class OCRSeitenErgebnis
        Public Property Text As String
        Public Property Sprache As String
        Public Property Rotation As Windows.Graphics.Imaging.BitmapRotation
    End Class
    Private Class MLAbschnitt
        Public Property Text As String
        Public Property Sprache As String
        Public Property StartPosition As Integer
    End Class
#Region "AktualisiereSatzSprachenMitKontext"
    ''' <summary>
    ''' Returns grundSprache for an empty sentence list or an out-of-range index; otherwise the
    ''' sentence's own score decides first, and only a zero or tied score falls back to the
    ''' preceding sentences.
    ''' </summary>
    Private Function ErmittleSatzSpracheMitKontext(index As Integer, grundSprache As String) As String
        If saetze Is Nothing OrElse saetze.Length = 0 Then Return grundSprache
        If index < 0 OrElse index >= saetze.Length Then Return grundSprache

        Dim bewertung = BewerteSatzSprache(saetze(index))

        If IstSatzSpracheKlar(bewertung) Then Return bewertung.Sprache

        ' A positive best score strictly above the runner-up wins even when IstSatzSpracheKlar
        ' rejects it, so context below is used only for ties and zero scores.
        If bewertung.BesterScore > 0 AndAlso
            bewertung.BesterScore > bewertung.ZweiterScore Then
            Return bewertung.Sprache
        End If

        ' Klare Sprachen der vorherigen Sätze zählen
        Dim zaehler As New Dictionary(Of String, Integer)

        ' Looks at most at the two previous sentences; at index 0 the loop is empty and at index 1
        ' it covers one sentence, so neither can reach the count of 2 required below.
        For i = Math.Max(0, index - 2) To index - 1
            Dim vorBewertung = BewerteSatzSprache(saetze(i))

            If IstSatzSpracheKlar(vorBewertung) Then
                If Not zaehler.ContainsKey(vorBewertung.Sprache) Then
                    zaehler(vorBewertung.Sprache) = 0
                End If
                zaehler(vorBewertung.Sprache) += 1
            End If
        Next

        If zaehler.Count > 0 Then
            Dim beste = zaehler.OrderByDescending(Function(x) x.Value).First()
            ' A language wins only if both previous sentences were clearly in it, e.g. sentences 3
            ' and 4 clearly EN gives EN for sentence 5, while one EN and one DE leaves each at 1
            ' and returns grundSprache.
            If beste.Value >= 2 Then Return beste.Key
        End If

        Return grundSprache
    End Function

    ''' <summary>
    ''' Rebuilds satzSprachen from scratch with one entry per sentence, so index i always matches
    ''' saetze(i); passes 2 and 3 only overwrite entries, never add or remove.
    ''' </summary>
    Private Sub AktualisiereSatzSprachenMitKontext(grundSprache As String)
        satzSprachen.Clear()

        If saetze Is Nothing OrElse saetze.Length = 0 Then Exit Sub

        Dim bewertungen As New List(Of SprachBewertung)

        ' ---------------------------------------------------------------------
        ' 1. Alle Sätze bewerten; ohne Treffer gilt die Grundsprache
        ' ---------------------------------------------------------------------
        For i = 0 To saetze.Length - 1
            ' Each sentence is scored once here and kept in bewertungen at the same index, so
            ' passes 2 and 3 reuse the scores instead of evaluating again.
            Dim bewertung = BewerteSatzSprache(saetze(i))
            bewertungen.Add(bewertung)

            If bewertung.BesterScore > 0 AndAlso
                Not String.IsNullOrWhiteSpace(bewertung.Sprache) Then
                satzSprachen.Add(bewertung.Sprache)
            Else
                satzSprachen.Add(grundSprache)
            End If
        Next

        ' ---------------------------------------------------------------------
        ' 2. Nachbarkontext für unentschiedene Sätze:
        '    Stimmen Vorgänger und Nachfolger überein, wird deren Sprache übernommen
        ' ---------------------------------------------------------------------
        If satzSprachen.Count >= 3 Then
            ' First and last sentences are skipped because they lack a neighbour on one side;
            ' entries changed earlier in this loop are already seen as the previous neighbour,
            ' e.g. DE, tied, DE turns the middle one into DE.
            For i = 1 To satzSprachen.Count - 2

                Dim bewertung = bewertungen(i)

                If bewertung.BesterScore > 0 AndAlso
                    bewertung.BesterScore = bewertung.ZweiterScore Then

                    Dim vorher = satzSprachen(i - 1)
                    Dim nachher = satzSprachen(i + 1)

                    If vorher = nachher Then
                        satzSprachen(i) = vorher
                    End If
                End If

            Next
        End If

        ' ---------------------------------------------------------------------
        ' 3. Zitatinseln erkennen
        '
        ' Ein Satz mit ungerader Anzahl Anführungszeichen (oder mit ' am Anfang)
        ' öffnet bzw. schließt eine Zitatinsel. Innerhalb der Insel übernehmen
        ' Sätze ohne eindeutige Bewertung die Sprache des Inselanfangs.
        ' ---------------------------------------------------------------------

        Dim inInsel = False
        Dim inselSprache = ""

        For i = 0 To saetze.Length - 1
            Dim satz = saetze(i)
            Dim bewertung = bewertungen(i)

            ' Counts straight double quotes, the low opening quote and the curly left and right
            ' double quotes (U+201C, U+201D).
            Dim anzahlAnfangEnde = Aggregate z In satz Where z = """"c OrElse z = "„"c OrElse z = ChrW(&H201C) OrElse z = ChrW(&H201D) Into Count()

            ' A leading apostrophe counts only outside an island, so it can open an island but
            ' never close one.
            If Not inInsel AndAlso satz.TrimStart().StartsWith("'") Then
                anzahlAnfangEnde += 1
            End If

            ' Runs before the open/close check, so the sentence that opens an island keeps its own
            ' language, while sentences inside it with zero or tied scores take the island
            ' language.
            If inInsel AndAlso Not String.IsNullOrWhiteSpace(inselSprache) Then
                If bewertung.BesterScore = 0 OrElse
                   bewertung.BesterScore = bewertung.ZweiterScore Then
                    satzSprachen(i) = inselSprache
                End If
            End If

            ' An odd quote count toggles the island; a sentence with two quotes neither opens nor
            ' closes. The island language is the opening sentence's value after passes 1 and 2.
            If Not inInsel AndAlso anzahlAnfangEnde Mod 2 = 1 Then
                inInsel = True
                inselSprache = satzSprachen(i)

            ElseIf inInsel AndAlso anzahlAnfangEnde Mod 2 = 1 Then
                If bewertung.BesterScore = 0 OrElse
                   bewertung.BesterScore = bewertung.ZweiterScore Then
                    If Not String.IsNullOrWhiteSpace(inselSprache) Then
                        satzSprachen(i) = inselSprache
                    End If
                End If
                inInsel = False
                ' Cleared so a later island never inherits this island's language.
                inselSprache = ""
            End If
        Next

    End Sub
    ''' <summary>
    ''' Writes one block per sentence with fresh scores, the final language from satzSprachen
    ''' (grundSprache if the list is shorter) and a label; saetze must be set, since the loop reads
    ''' its Length.
    ''' </summary>
    Private Sub ZeigeSprachAnalyseTest(grundSprache As String)

        Dim sb As New System.Text.StringBuilder()
        Dim pfad As String

        For i = 0 To saetze.Length - 1

            Dim bewertung = BewerteSatzSprache(saetze(i))
            Dim klar = IstSatzSpracheKlar(bewertung)

            Dim erkannteSprache =
            If(i >= 0 AndAlso i < satzSprachen.Count, satzSprachen(i), grundSprache)

            Dim methode As String

            ' The label is derived afterwards: a sentence that is not clear but whose final
            ' language differs from grundSprache, including a strict score lead, is labelled
            ' KONTEXT.
            If klar Then
                methode = "KLAR"
            ElseIf erkannteSprache <> grundSprache Then
                methode = "KONTEXT"
            Else
                methode = "INSEL / GRUNDSPRACHE"
            End If

            sb.AppendLine(
                 "Satz " & (i + 1) &
                 " | erkannt: " & bewertung.Sprache &
                 " | Score: " & bewertung.BesterScore & ":" & bewertung.ZweiterScore &
                 " | Ergebnis: " & erkannteSprache &
                 " | Methode: " & methode)

            sb.AppendLine(saetze(i))

            ' The ML line appears only when mlSatzAbschnitte has a non-empty entry at this index;
            ' each section is shown as language plus word count.
            If i < mlSatzAbschnitte.Count AndAlso
             mlSatzAbschnitte(i) IsNot Nothing AndAlso
             mlSatzAbschnitte(i).Count > 0 Then

                sb.Append("ML: ")

                For Each mlA In mlSatzAbschnitte(i)
                    ' Counts runs of letters, digits, umlauts, ß and apostrophes, e.g. "good
                    ' morning" gives 2 and "don't" gives 1.
                    Dim anzahlWoerter = Regex.Matches(mlA.Text, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b").Count
                    sb.Append(mlA.Sprache & "(" & anzahlWoerter & ") ")
                Next

                sb.AppendLine()

            End If

            sb.AppendLine()

        Next

        ' The report file next to the executable is overwritten on each call and then opened in
        ' the default program through the shell (under Mono, which refuses to shell-execute a
        ' document, through the desktop's xdg-open).
        pfad = Path.Combine(Application.StartupPath, "LISA_Sprachanalyse.txt")
        File.WriteAllText(pfad, sb.ToString(), Encoding.UTF8)

        Dim unix As Boolean = Environment.OSVersion.Platform = PlatformID.Unix
        Process.Start(New ProcessStartInfo() With {
     .FileName = If(unix, "xdg-open", pfad),
     .Arguments = If(unix, """" & pfad & """", ""),
     .UseShellExecute = True
    })

    End Sub

    ''' <summary>
    ''' True when some inner section is in another language, has at least two words and sits between
    ''' two grundSprache sections. For example DE, EN "good morning", DE is true, but a one-word EN
    ''' section is not. First and last sections never qualify, and fewer than three sections give
    ''' False.
    ''' </summary>
    Private Function HatEchteSprachinsel(abschnitte As List(Of MLAbschnitt),
                                         grundSprache As String) As Boolean

        If abschnitte Is Nothing OrElse abschnitte.Count < 3 Then Return False

        For i = 1 To abschnitte.Count - 2

            Dim abschnitt = abschnitte(i)

            If abschnitt.Sprache <> grundSprache AndAlso
            Regex.Matches(abschnitt.Text, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b").Count >= 2 AndAlso
            abschnitte(i - 1).Sprache = grundSprache AndAlso
            abschnitte(i + 1).Sprache = grundSprache Then
                Return True
            End If

        Next

        Return False

    End Function

#End Region

    ''' <summary>
    ''' When the camera option is checked without left Ctrl held, the ADF option is cleared and an
    ''' open CamPreview is reused or a new one is created, owned by this form; holding left Ctrl
    ''' leaves the ADF option and the preview untouched.
    ''' </summary>
    Private Sub rbCamera_CheckedChanged(sender As Object, e As EventArgs) Handles rbCamera.CheckedChanged
        ' Sobald die Kamera aktiviert wird, ADF deaktivieren und Vorschau zeigen
        If rbCamera.Checked Then
            ' Prüfen, ob die linke STRG-Taste gedrückt ist
            Dim ctrlGedrueckt As Boolean = (GetAsyncKeyState(Keys.LControlKey) And &H8000S) <> 0
            If Not ctrlGedrueckt Then
                cbADF.Checked = False
                ' nur die Kamera aktivieren, wenn STRG nicht gedrückt ist
                Dim preview = Application.OpenForms.OfType(Of CamPreview)().FirstOrDefault()
                If preview IsNot Nothing Then
                    preview.Show()
                    preview.BringToFront()
                    preview.Activate()
                    preview.Focus()
                Else
                    Dim newPreview As New CamPreview()
                    newPreview.Show(Me)
                    ' Deferred through BeginInvoke, so the camera selection handler runs after
                    ' Show has returned and queued messages are processed.
                    BeginInvoke(Sub() newPreview.cbCamera_SelectedIndexChanged(Nothing, Nothing))
                End If
            End If
        End If
    End Sub

#Region "Aktualisiere Sprache und UI-Elemente"

    ''' <summary>
    ''' Sets the culture for this thread, for threads created later, and for the Systemtexte
    ''' resource lookups; labels change only when ApplySystemLanguageLabels runs afterwards.
    ''' </summary>
    Private Sub SetzeLisaUICulture(culture As Globalization.CultureInfo)
        ' neue CultureInfo merken
        lisaUICulture = culture
        ' Standard-UI-Kultur für neue Threads
        System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = culture
        ' UI-Kultur des aktuellen Threads
        Thread.CurrentThread.CurrentUICulture = culture
        ' gilt für das Systemtexte-Modul
        LISA6.Systemtexte.Culture = culture
    End Sub

    Private Sub ApplySystemLanguageLabels()

        lblVolume.Text = LISA6.Systemtexte.LABEL_VOLUME
        lbSpeed.Text = LISA6.Systemtexte.LABEL_SPEED
        ' The {value} placeholder takes the trackbar value at the time of this call.
        lbFontSize.Text = LISA6.Systemtexte.LABEL_FONT_SIZE.Replace("{value}", tbFontSize.Value.ToString())

        rbCamera.Text = LISA6.Systemtexte.LABEL_CAMERA
        rbScanner.Text = LISA6.Systemtexte.LABEL_SCANNER

        cbSatzzeichen.Text = LISA6.Systemtexte.LABEL_PUNCTUATION
        cbTranslate.Text = LISA6.Systemtexte.LABEL_TRANSLATE
        cbADF.Text = LISA6.Systemtexte.LABEL_ADF

    End Sub

#End Region

#Region "Demo-Code / Lizenzprüfung"

    ''' <summary>
    ''' Three cases: the demo file exists and nothing happens; start and end are in the registry and
    ''' the file is rebuilt from them; otherwise a new demo starts and is written to both file and
    ''' registry. CreateSubKey opens or creates the key, so regKey is usable.
    ''' </summary>
    Private Sub InitialisiereDemo()

        Using regKey = Registry.CurrentUser.CreateSubKey("Software\LISA6")


            Dim regStart As String = CStr(regKey.GetValue("DemoStart", ""))
            Dim regEnde As String = CStr(regKey.GetValue("DemoEnde", ""))
            Dim regLetzterGueltig As String = CStr(regKey.GetValue("LetzterGueltigerStart", ""))

            ' Wenn Demo-Datei vorhanden ist → nichts tun (übernimmt LadeDemoDaten)
            If File.Exists(demoPfad) Then Exit Sub

            ' Wenn beide Registry-Werte existieren → neue LISA.dmo schreiben
            If regStart <> "" AndAlso regEnde <> "" Then
                Dim sb2 As New StringBuilder()
                sb2.AppendLine("DemoStart=" & regStart)
                sb2.AppendLine("DemoEnde=" & regEnde)
                sb2.AppendLine("LetzterGueltigerStart=" & regLetzterGueltig)
                File.WriteAllText(demoPfad, sb2.ToString(), Encoding.UTF8)
                Exit Sub
            End If

            ' Wenn keine Demo vorhanden ist → Demo neu starten
            Dim demoStart As DateTime = DateTime.Now
            ' The end is the last tick of the 29th day after the start day, e.g. a start at 14:00
            ' on day D ends at 23:59:59.9999999 on day D+29.
            Dim demoEnde As DateTime = demoStart.Date.AddDays(30).AddTicks(-1)
            Dim letzterGueltigerStart As DateTime = demoStart

            ' The "O" round-trip format keeps full tick precision and the DateTime kind, so
            ' LadeDemoDaten can parse the values back.
            Dim startStr = demoStart.ToString("O")
            Dim endeStr = demoEnde.ToString("O")
            Dim gueltigStr = letzterGueltigerStart.ToString("O")

            Dim sb As New StringBuilder()
            sb.AppendLine("DemoStart=" & startStr)
            sb.AppendLine("DemoEnde=" & endeStr)
            sb.AppendLine("LetzterGueltigerStart=" & gueltigStr)
            File.WriteAllText(demoPfad, sb.ToString(), Encoding.UTF8)

            regKey.SetValue("DemoStart", startStr)
            regKey.SetValue("DemoEnde", endeStr)
            regKey.SetValue("LetzterGueltigerStart", gueltigStr)
        End Using
    End Sub

    ''' <summary>
    ''' Reads key=value lines into the three date fields; the Substring offsets 10, 9 and 22 equal
    ''' the prefix lengths. A failed TryParse sets the field to DateTime.MinValue, unknown lines are
    ''' ignored, and without a file the fields keep their values.
    ''' </summary>
    Private Sub LadeDemoDaten()
        If Not File.Exists(demoPfad) Then Exit Sub

        Dim lines = File.ReadAllLines(demoPfad, Encoding.UTF8)

        For Each line In lines
            If line.StartsWith("DemoStart=") Then
                DateTime.TryParse(line.Substring(10), demoStart)
            ElseIf line.StartsWith("DemoEnde=") Then
                DateTime.TryParse(line.Substring(9), demoEnde)
            ElseIf line.StartsWith("LetzterGueltigerStart=") Then
                DateTime.TryParse(line.Substring(22), letzterGueltigerStart)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overwrites the demo file with all three fields in the same line format InitialisiereDemo
    ''' writes.
    ''' </summary>
    Private Sub SpeichereDemoDaten()
        Dim sb As New StringBuilder
        sb.AppendLine("DemoStart=" & demoStart.ToString("O"))
        sb.AppendLine("DemoEnde=" & demoEnde.ToString("O"))
        sb.AppendLine("LetzterGueltigerStart=" & letzterGueltigerStart.ToString("O"))
        File.WriteAllText(demoPfad, sb.ToString(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Returns False after speaking a message and calling Application.Exit when the clock is
    ''' earlier than the last valid start or later than demoEnde. Otherwise it stores the current
    ''' time as the last valid start in the file and the registry and returns True. The fields must
    ''' already be loaded, and the demo file must exist for ReadAllLines.
    ''' </summary>
    Private Function PruefeDemoZeit() As Boolean
        Dim jetzt As DateTime = DateTime.Now

        ' Systemzeit liegt vor dem letzten gültigen Start → Uhr zurückgestellt
        If jetzt < letzterGueltigerStart Then
            ' Queued asynchronous speech is cancelled so the blocking Speak call below plays the
            ' message at once and finishes before the exit.
            synthesizer.SpeakAsyncCancelAll()
            AktualisiereSprachParameter()
            WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
            synthesizer.Speak(LISA6.Systemtexte.MSG_DATE_TIME_INVALID)
            Application.Exit()
            Return False
        End If

        If jetzt > demoEnde Then
            synthesizer.SpeakAsyncCancelAll()
            AktualisiereSprachParameter()
            WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
            synthesizer.Speak(LISA6.Systemtexte.MSG_DEMO_EXPIRED)
            Application.Exit()
            Return False
        End If

        ' Aktualisierung des letzten gültigen Startdatums
        letzterGueltigerStart = jetzt

        ' In LISA.dmo aktualisieren
        Dim lines = File.ReadAllLines(demoPfad, System.Text.Encoding.UTF8)
        ' Only the first LetzterGueltigerStart line is replaced; without such a line the file is
        ' written back unchanged.
        For i = 0 To lines.Length - 1
            If lines(i).StartsWith("LetzterGueltigerStart=") Then
                lines(i) = "LetzterGueltigerStart=" & letzterGueltigerStart.ToString("O")
                Exit For
            End If
        Next
        File.WriteAllLines(demoPfad, lines, System.Text.Encoding.UTF8)

        ' In Registry aktualisieren
        Using regKey = Registry.CurrentUser.CreateSubKey("Software\LISA6")
            regKey.SetValue("LetzterGueltigerStart", letzterGueltigerStart.ToString("O"))
        End Using

        Return True
    End Function

    Private Sub SageDemoStatusBeimStart()
        ' Days are counted between calendar dates only, e.g. with demoEnde on day D+29, day D+27
        ' gives 2 (active message), D+28 gives 1 (ends tomorrow), and D+29 or later falls to the
        ' ends-today message.
        Dim verbleibendeTage As Integer = CInt((demoEnde.Date - DateTime.Now.Date).TotalDays)
        Dim formatiertesDatum As String = demoEnde.ToString("D", lisaUICulture)

        Dim nachricht As String

        If verbleibendeTage > 1 Then
            nachricht = LISA6.Systemtexte.MSG_DEMO_ACTIVE.Replace("{days}", verbleibendeTage.ToString()).Replace("{date}", formatiertesDatum)
        ElseIf verbleibendeTage = 1 Then
            nachricht = LISA6.Systemtexte.MSG_DEMO_ENDS_TOMORROW.Replace("{date}", formatiertesDatum)
        Else
            nachricht = LISA6.Systemtexte.MSG_DEMO_ENDS_TODAY
        End If

        AktualisiereSprachParameter()
        WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
        ' SpeakAsync lets startup continue while the message plays.
        synthesizer.SpeakAsync(nachricht)
    End Sub

    ''' <summary>
    ''' Valid only when Licensed is "1", both codes are non-blank, LicenceCode equals
    ''' Register.ErzeugeLizenzCode() and UnlockCode equals the unlock code derived from that
    ''' expected value. OpenSubKey does not create the key, so a missing key gives False, and any
    ''' exception also gives False.
    ''' </summary>
    Private Function LizenzIstGueltig() As Boolean
        Try
            Using regKey = Registry.CurrentUser.OpenSubKey("Software\LISA6")
                If regKey Is Nothing Then Return False

                Dim licensed As String = CStr(regKey.GetValue("Licensed", ""))
                Dim licenceCode As String = CStr(regKey.GetValue("LicenceCode", ""))
                Dim unlockCode As String = CStr(regKey.GetValue("UnlockCode", ""))

                If licensed <> "1" Then Return False
                If String.IsNullOrWhiteSpace(licenceCode) Then Return False
                If String.IsNullOrWhiteSpace(unlockCode) Then Return False

                Dim erwarteterPLC = Register.ErzeugeLizenzCode()
                If licenceCode <> erwarteterPLC Then Return False

                Dim erwarteterPUC = Register.ErzeugeFreischaltcode(erwarteterPLC)
                If unlockCode <> erwarteterPUC Then Return False

                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
