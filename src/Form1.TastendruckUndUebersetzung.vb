' Reacts to numeric-pad and Enter key commands, starts OCR scans with a two-press confirmation
' when unsaved text would be replaced, checks internet reachability, and offers translation of
' recognised text. Translation choices are cached per language in uebersetzungsEntscheidungen,
' keyed by the upper-case two-letter code. A pending yes/no answer is awaited through the
' TaskCompletionSource in uebersetzungsAuswahlTcs, which other code completes. Each async step
' captures uebersetzungsVorgangsNummer before awaiting and abandons its work if the number has
' changed. uebersetzungsSperre allows only one translation dialog at a time.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Reflection.Metadata.Ecma335
Imports System.Threading
Imports System.Threading.Tasks
Imports Rectangle = System.Drawing.Rectangle

Imports LISA6.LISA6
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Tesseract
Imports System.Text.Json
Partial Public Class Form1

    Private Async Sub VerarbeiteTastendruckAsync(key As Keys)

        ' Because of this await, the caller of this Async Sub gets control back at once, and the
        ' key is handled 50 ms later.
        Await Task.Delay(50)

        'Globale Aktionen
        Select Case key
            ' Each global key performs its action and leaves. Keys not listed in this Select Case
            ' are ignored.
            Case Keys.NumPad0 : TogglePause() : Exit Sub
            Case Keys.NumPad2 : BuchstabiereWort() : Exit Sub
            Case Keys.NumPad5 : SageDatumUndZeit() : Exit Sub
            Case Keys.Enter ' Start mit Enter
                If isScanning Then Exit Sub ' aktiver Scan läuft bereits

                Dim inhaltVorhanden As Boolean = Not String.IsNullOrWhiteSpace(rtbOCR.Text)
                Dim archivVorhanden As Boolean = Not String.IsNullOrWhiteSpace(aktuelleArchivDatei) AndAlso File.Exists(aktuelleArchivDatei)

                ' The warning applies only when there is recognised text and no existing archive
                ' file for it. Empty text, or text that is already saved, starts the scan on the
                ' first Enter.
                If inhaltVorhanden AndAlso Not archivVorhanden Then
                    ' Scan erzeugt Text, der aktuell nicht gespeichert ist
                    If Not scanOhneSpeichernBestaetigungAktiv Then
                        ' Example: the first Enter with unsaved text sets the flag, plays the
                        ' warning and stops. A second Enter finds the flag set, clears it and goes
                        ' on to start the scan.
                        scanOhneSpeichernBestaetigungAktiv = True

                        ' Warnung samt Bestätigungsfrage  etc. erst nach der Sprachausgabe der vorstehenden Texte
                        SageSystemMeldung(Systemtexte.MSG_UNSAVED_SCAN_CONFIRM, True)

                        Exit Sub
                    Else
                        ' zweiter Enter: Ablauf bestätigt oder abgebrochen
                        scanOhneSpeichernBestaetigungAktiv = False
                    End If
                Else
                    ' irgendein Enter: Prüfung nicht nötig (gespeichert oder leer) ODER aktuell gespeicherter Text wird neu gescannt
                    scanOhneSpeichernBestaetigungAktiv = False
                End If

                If rbCamera.Checked Then
                    ' Live-Kamera starten
                    Dim preview As New CamPreview
                    preview.Show(Me)
                    ' BeginInvoke posts the call to the form's message loop, so ToggleLiveOcr runs
                    ' after the current code returns rather than during Show.
                    BeginInvoke(Sub()
                                    preview.ToggleLiveOcr()
                                End Sub)
                Else
                    ' unkonditioniert → neuen Scan erzwingen
                    StopUndLeereAlles()
                    ' False here versus True in SeiteAnfuegen marks a fresh scan, after
                    ' StopUndLeereAlles has cleared the previous state.
                    Await StarteOcrProzess(False)
                End If
        End Select


    End Sub

    Private Async Sub SeiteAnfuegen()
        ' Pages are not added while a scan is running.
        If isScanning Then Exit Sub

        Await StarteOcrProzess(True)

    End Sub

    ''' <summary>
    ''' Returns True only for a success status within 3 seconds. A timeout, a DNS or network
    ''' failure, or any other exception gives False.
    ''' </summary>
    Private Async Function IstInternetVerfuegbar() As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(3)
                Using response = Await client.GetAsync("https://www.microsoft.com")
                    Return response.IsSuccessStatusCode
                End Using

            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fire-and-forget: the label is updated after the probe finishes, which takes up to the
    ''' 3-second timeout.
    ''' </summary>
    Private Async Sub AktualisiereInternetStatus()
        Dim internetVerfuegbar As Boolean = Await IstInternetVerfuegbar()

        If internetVerfuegbar Then
            lbWWW.Text = "🌐 ON"
        Else
            lbWWW.Text = "🌐 OFF"
        End If

    End Sub

    Private Async Function VerarbeiteUebersetzungsWarteschlange() As Task
        ' Reentrancy guard: a second call returns at once while the first is still draining the
        ' queue. The Finally block resets the flag even if an exception occurs.
        If uebersetzungsWarteschlangeAktiv Then Exit Function
        uebersetzungsWarteschlangeAktiv = True

        Try
            While uebersetzungsWarteschlange.Count > 0
                Dim auftrag = uebersetzungsWarteschlange.Dequeue()
                ' If the operation number changes during an await, the loop stops and any
                ' remaining queued jobs stay in the queue.
                Dim vorgang = uebersetzungsVorgangsNummer
                Dim sprache = auftrag.Sprache.ToUpper

                ' Bereits entschieden? → Kein Dialog erneut zeigen
                If uebersetzungsEntscheidungen.ContainsKey(sprache) Then Continue While

                ' Internetprüfung
                Dim internetOk = Await IstInternetVerfuegbar()
                If vorgang <> uebersetzungsVorgangsNummer Then Exit While
                lbWWW.Text = If(internetOk, "ON", "OFF")
                ' When offline, the job is dropped without recording a decision, so the language
                ' can be asked about again later.
                If Not internetOk Then Continue While

                ' Auswahlaufforderung
                uebersetzungsAuswahlTcs = New TaskCompletionSource(Of Boolean)()
                uebersetzungsAuswahlAktiv = True

                ' Ansage der Aufforderung
                SageSystemMeldung(Systemtexte.MSG_TRANSLATION_PROMPT.Replace("{language}", New CultureInfo(sprache.ToLower).DisplayName), True)

                ' Waits until other code completes the TaskCompletionSource with the user's yes or
                ' no.
                Dim ja As Boolean = Await uebersetzungsAuswahlTcs.Task
                If vorgang <> uebersetzungsVorgangsNummer Then Exit While
                uebersetzungsAuswahlTcs = Nothing

                ' Entscheidung speichern
                uebersetzungsEntscheidungen(sprache) = ja
            End While
        Finally
            uebersetzungsWarteschlangeAktiv = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the original text when the detected language matches the UI language, when offline,
    ''' or when translation is declined. Returns Nothing when the operation number changed, so
    ''' callers must treat Nothing as cancelled. Example: UI "de" and detected "de" both become
    ''' "DE", and the text comes back unchanged.
    ''' </summary>
    Private Async Function PruefeUebersetzungsAngebot(ByVal erkannteSprache As String, ByVal textZumUebersetzen As String) As Task(Of String)

        Dim vorgang = uebersetzungsVorgangsNummer
        Dim uiSprache As String = lisaUICulture.TwoLetterISOLanguageName.ToUpper
        If erkannteSprache.ToUpper = uiSprache Then Return textZumUebersetzen

        ' Internetprüfung
        Dim internetOk = Await IstInternetVerfuegbar()
        If vorgang <> uebersetzungsVorgangsNummer Then Return Nothing

        lbWWW.Text = If(internetOk, "ON", "OFF")
        If Not internetOk Then Return textZumUebersetzen

        Dim keyLanguage = erkannteSprache.ToUpper

        Dim uebersetzen As Boolean

        ' OnTheFly aktiviert
        If cbTranslate.Checked Then
            ' The checkbox forces translation without asking and without storing a decision.
            uebersetzen = True

            ' Entscheidung für diese Sprache bekannt
        ElseIf uebersetzungsEntscheidungen.ContainsKey(keyLanguage) Then
            uebersetzen = uebersetzungsEntscheidungen(keyLanguage)

        Else
            'Auswahlaufforderung
            Dim auswahlTcs As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            ' The source is published so that other code can complete it.
            ' RunContinuationsAsynchronously keeps this method from resuming inline inside the
            ' code that completes it.
            uebersetzungsAuswahlTcs = auswahlTcs
            uebersetzungsAuswahlAktiv = True

            ' Ansage der Aufforderung
            SageSystemMeldung(Systemtexte.MSG_TRANSLATION_PROMPT.Replace("{language}", New CultureInfo(erkannteSprache.ToLower).DisplayName), True)

            uebersetzen = Await auswahlTcs.Task

            ' The shared fields are cleared only if no newer prompt has replaced this source in
            ' the meantime.
            If ReferenceEquals(uebersetzungsAuswahlTcs, auswahlTcs) Then
                uebersetzungsAuswahlAktiv = False
                uebersetzungsAuswahlTcs = Nothing
            End If

            ' A decision is not stored for an operation that has been superseded.
            If vorgang <> uebersetzungsVorgangsNummer Then Return Nothing
            ' Entscheidung speichern
            uebersetzungsEntscheidungen(keyLanguage) = uebersetzen
        End If

        If vorgang <> uebersetzungsVorgangsNummer Then Return Nothing

        If Not uebersetzen Then Return textZumUebersetzen

        ' Only one translation dialog is shown at a time. The Finally block releases the lock even
        ' on the early Return below.
        Await uebersetzungsSperre.WaitAsync

        Try
            ' Checked again because waiting for the lock may have outlasted the operation.
            If vorgang <> uebersetzungsVorgangsNummer Then Return Nothing
            Dim sprInfo As New CultureInfo(keyLanguage.ToLower)
            SageSystemMeldung(Systemtexte.MSG_TRANSLATING.Replace("{language}", sprInfo.DisplayName), True)

            Using frm As New FormTranslate()

                frm.QuellText = textZumUebersetzen

                frm.ZielSprache = lisaUICulture.TwoLetterISOLanguageName.ToLowerInvariant

                ' A result other than OK, or an empty translation, falls back to the source text.
                ' Both branches stop tmrUebersetzung.
                If frm.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrWhiteSpace(frm.UebersetzterText) Then
                    tmrUebersetzung.Stop()

                    Return frm.UebersetzterText
                Else
                    tmrUebersetzung.Stop()

                    Return textZumUebersetzen
                End If
            End Using
        Finally
            uebersetzungsSperre.Release()
        End Try

    End Function


    Private Async Sub SeiteVorAktuellerSeiteEinfuegen()
        If isScanning Then Exit Sub

        Dim vorhanden As Integer = ErmittleAktuelleSeite()
        ' Example: if the current page is 3, the announcement names page 4. StarteOcrProzess(True)
        ' is the same call that SeiteAnfuegen makes, and only seiteVorherEinfuegenAktiv tells the
        ' two apart.
        Dim naechste As Integer = vorhanden + 1

        ' Sprachausgabe
        SageSystemMeldung(Systemtexte.MSG_INSERT_BEFORE_PAGE.Replace("{page}", naechste.ToString), True)

        ' Modus aktivieren
        seiteVorherEinfuegenAktiv = True

        ' OCR starten (nicht insertAfter)
        Await StarteOcrProzess(True)
    End Sub


End Class
