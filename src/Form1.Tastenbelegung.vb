' Maps keys pressed on the main form to program functions, so the program can be run by speech
' feedback alone, mostly from the numeric keypad. ProcessCmdKey dispatches in a fixed order: it
' clears the scan-without-saving flag, then handles Control plus arrow keys for the manual
' settings, then open translation and delete confirmations, and finally single keys. The steps
' share state on the form, such as aktuellerModus, isScanning, the archive list and index, and
' several confirmation flags. Two timers watch keys that stay held down: tmrSpulen polls NumPad4
' and NumPad6 for sentence scrolling, and tmrKameraNachStrg waits for left Control to be released.
Imports System.IO
Imports System.Speech.Synthesis
Imports System.Text
Imports System.Text.RegularExpressions
Imports OpenCvSharp
Imports System.Linq


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '#####################################################
    '##  Mapping und Start der Funktionen
    '#####################################################

    '========================
    ' Programmmodus
    '========================
    '========================
    ' Für die Sprachausgabe - aktive UI Culture
    '========================
    '========================
    ' Für die manuellen Funktionen
    '========================
    '========================
    ' archiv
    '========================
    '=================================================
    '=================================================
    ' Für das Spulen (Satzweise)
    '=================================================
    '=================================================
    ' Für Sprachumschaltung bei Übersetzungen
    '=================================================
    '=================================================
    ' Für die Übersetzungsauswahl
    '=================================================
    '=================================================

    Private Sub WaehleManuelleBedienfunktion(richtung As Integer)
        ' Manual settings are only reachable outside reading mode and while no scan runs. The
        ' index moves through nine items, 0 to 8, and wraps at both ends: from 8 with richtung 1
        ' it goes to 0, and from 0 with richtung -1 it goes to 8.
        If aktuellerModus <> ProgrammModus.Vorlesemodus AndAlso Not isScanning Then
            manuellerBedienIndex += richtung
            If manuellerBedienIndex < 0 Then
                manuellerBedienIndex = 8
            End If
            If manuellerBedienIndex > 8 Then
                manuellerBedienIndex = 0
            End If
            ' Cancels queued speech so the new item is announced right away and not after an older
            ' announcement.
            synthesizer.SpeakAsyncCancelAll()
            Select Case manuellerBedienIndex
                Case 0
                    cbVoices.Focus()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_LANGUAGE_VALUE.Replace("{value}", cbVoices.Text), False)
                Case 1
                    tbVolume.Focus()
                    ' Only the three track bar items stamp letzteManuelleWertAnsage.
                    letzteManuelleWertAnsage = Date.Now
                    ' The spoken volume is the track bar value times five, so a value of 20 is
                    ' announced as 100 percent.
                    SageSystemMeldung(LISA6.Systemtexte.MSG_VOLUME_PERCENT.Replace("{value}", (tbVolume.Value * 5).ToString()), False)
                Case 2
                    tbSpeed.Focus()
                    letzteManuelleWertAnsage = Date.Now
                    SageSystemMeldung(LISA6.Systemtexte.MSG_SPEED_VALUE.Replace("{value}", tbSpeed.Value.ToString()), False)
                Case 3
                    tbFontSize.Focus()
                    letzteManuelleWertAnsage = Date.Now
                    SageSystemMeldung(LISA6.Systemtexte.MSG_FONT_SIZE_VALUE.Replace("{value}", tbFontSize.Value.ToString()), False)
                Case 4
                    ' The source item announces whichever radio button is checked at the moment
                    ' and focuses it.
                    If rbScanner.Checked Then
                        rbScanner.Focus()
                        SageSystemMeldung(LISA6.Systemtexte.MSG_OCR_SOURCE_SCANNER, False)
                    Else
                        rbCamera.Focus()
                        SageSystemMeldung(LISA6.Systemtexte.MSG_OCR_SOURCE_CAMERA, False)
                    End If
                Case 5
                    cbSatzzeichen.Focus()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_PUNCTUATION_STATE.Replace("{state}", If(cbSatzzeichen.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF)), False)
                Case 6
                    cbTranslate.Focus()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_TRANSLATE_STATE.Replace("{state}", If(cbTranslate.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF)), False)
                Case 7
                    cbADF.Focus()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_ADF_STATE.Replace("{state}", If(cbADF.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF)), False)
                Case 8
                    lbFonts.Focus()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_FONT_VALUE.Replace("{value}", lbFonts.Text), False)
            End Select
        End If
    End Sub

    Private Sub AendereOCRQuelle(richtung As Integer)
        ' Toggles between scanner and camera whatever the value of richtung, so Control plus Left
        ' and Control plus Right both switch the source.
        If aktuellerModus <> ProgrammModus.Vorlesemodus AndAlso Not isScanning Then
            synthesizer.SpeakAsyncCancelAll()
            If rbScanner.Checked Then
                rbCamera.Checked = True
                rbCamera.Focus()
                SageSystemMeldung(LISA6.Systemtexte.MSG_CAMERA, False)
                ' Opening the camera preview is left to tmrKameraNachStrg_Tick, which waits until
                ' left Control is released.
                tmrKameraNachStrg.Start()
                Return
            End If
            ' Switching back to the scanner stops the timer, so a preview that is still waiting to
            ' open is not shown.
            tmrKameraNachStrg.Stop()
            rbScanner.Checked = True
            rbScanner.Focus()
            SageSystemMeldung(LISA6.Systemtexte.MSG_SCANNER, False)
        End If
    End Sub

    Private Sub tmrKameraNachStrg_Tick(sender As Object, e As EventArgs) Handles tmrKameraNachStrg.Tick
        ' The high bit (&H8000) of GetAsyncKeyState is set while the key is held down. The timer
        ' keeps ticking until left Control is released and only then acts.
        If (GetAsyncKeyState(Keys.LControlKey) And &H8000) = 0 Then
            tmrKameraNachStrg.Stop()
            ' Checks again in case the source went back to the scanner after the timer started.
            If rbCamera.Checked Then
                ' Reuses an open CamPreview instead of creating a second one. A new preview gets
                ' this form as its owner.
                Dim vorschau As CamPreview = Application.OpenForms.OfType(Of CamPreview)().FirstOrDefault()
                If vorschau Is Nothing Then
                    vorschau = New CamPreview()
                    vorschau.Show(Me)
                Else
                    vorschau.Show()
                End If
                vorschau.BringToFront()
                vorschau.Activate()
                vorschau.Focus()
            End If
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Any key other than Enter or Insert ends a pending scan-without-saving confirmation
        ' before it is handled further.
        If scanOhneSpeichernBestaetigungAktiv AndAlso keyData <> Keys.Enter AndAlso keyData <> Keys.Insert Then
            scanOhneSpeichernBestaetigungAktiv = False
        End If

        ' Control plus Up or Down requires the left Control key to be physically held, read
        ' through GetAsyncKeyState. Control plus Left or Right below accepts either Control key
        ' through Control.ModifierKeys. These checks come before the confirmation blocks, so a
        ' pending confirmation does not block them.
        If (GetAsyncKeyState(Keys.LControlKey) And &H8000) <> 0 AndAlso aktuellerModus <> ProgrammModus.Vorlesemodus AndAlso Not isScanning Then
            If keyData = (Keys.Control Or Keys.Up) Then
                WaehleManuelleBedienfunktion(-1)
                Return True
            End If
            If keyData = (Keys.Control Or Keys.Down) Then
                WaehleManuelleBedienfunktion(1)
                Return True
            End If
        End If

        If aktuellerModus <> ProgrammModus.Vorlesemodus AndAlso Not isScanning AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            If keyData = (Keys.Control Or Keys.Left) Then
                ' Left changes the item chosen by manuellerBedienIndex. Track bars step down and
                ' stop at their Minimum without wrapping, and check boxes toggle in both
                ' directions.
                Select Case manuellerBedienIndex
                    Case 0
                        AendereManuelleStimme(-1)
                    Case 1
                        ' Setting Value on a track bar triggers whatever change handling the track
                        ' bar has. No announcement is made here.
                        tbVolume.Value = Math.Max(tbVolume.Minimum, tbVolume.Value - 1)
                    Case 2
                        tbSpeed.Value = Math.Max(tbSpeed.Minimum, tbSpeed.Value - 1)
                    Case 3
                        tbFontSize.Value = Math.Max(tbFontSize.Minimum, tbFontSize.Value - 1)
                    Case 4
                        AendereOCRQuelle(-1)
                    Case 5
                        cbSatzzeichen.Checked = Not cbSatzzeichen.Checked
                        SageSystemMeldung(If(cbSatzzeichen.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 6
                        cbTranslate.Checked = Not cbTranslate.Checked
                        SageSystemMeldung(If(cbTranslate.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 7
                        cbADF.Checked = Not cbADF.Checked
                        SageSystemMeldung(If(cbADF.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 8
                        ' A SelectedIndex of -1 counts as 0. With five fonts and none selected,
                        ' Left wraps to index 4. An empty list changes nothing.
                        If lbFonts.Items.Count <> 0 Then
                            Dim fontIndex As Integer = lbFonts.SelectedIndex
                            If fontIndex < 0 Then
                                fontIndex = 0
                            End If
                            fontIndex -= 1
                            If fontIndex < 0 Then
                                fontIndex = lbFonts.Items.Count - 1
                            End If
                            lbFonts.SelectedIndex = fontIndex
                            SageSystemMeldung(lbFonts.Text, False)
                        End If
                End Select
                ' The key is consumed for every item, including an empty font list.
                Return True
            End If
            If keyData = (Keys.Control Or Keys.Right) Then
                ' Mirrors the Left handling. Track bars stop at their Maximum, and check boxes
                ' toggle just as they do with Left.
                Select Case manuellerBedienIndex
                    Case 0
                        AendereManuelleStimme(1)
                    Case 1
                        tbVolume.Value = Math.Min(tbVolume.Maximum, tbVolume.Value + 1)
                    Case 2
                        tbSpeed.Value = Math.Min(tbSpeed.Maximum, tbSpeed.Value + 1)
                    Case 3
                        tbFontSize.Value = Math.Min(tbFontSize.Maximum, tbFontSize.Value + 1)
                    Case 4
                        AendereOCRQuelle(1)
                    Case 5
                        cbSatzzeichen.Checked = Not cbSatzzeichen.Checked
                        SageSystemMeldung(If(cbSatzzeichen.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 6
                        cbTranslate.Checked = Not cbTranslate.Checked
                        SageSystemMeldung(If(cbTranslate.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 7
                        cbADF.Checked = Not cbADF.Checked
                        SageSystemMeldung(If(cbADF.Checked, LISA6.Systemtexte.WORD_ON, LISA6.Systemtexte.WORD_OFF), False)
                    Case 8
                        ' With five fonts and none selected, Right selects index 1, because the
                        ' missing selection counts as 0 first. From the last font it wraps to 0.
                        If lbFonts.Items.Count <> 0 Then
                            Dim fontIndex As Integer = lbFonts.SelectedIndex
                            If fontIndex < 0 Then
                                fontIndex = 0
                            End If
                            fontIndex += 1
                            If fontIndex >= lbFonts.Items.Count Then
                                fontIndex = 0
                            End If
                            lbFonts.SelectedIndex = fontIndex
                            SageSystemMeldung(lbFonts.Text, False)
                        End If
                End Select
                Return True
            End If
        End If

        ' While a translation choice is open, Enter and Escape complete uebersetzungsAuswahlTcs
        ' with True or False. TrySetResult does not throw if the task was already completed. Other
        ' keys are not swallowed here and fall through to the handling below.
        If uebersetzungsAuswahlAktiv Then
            If keyData = Keys.Enter Then
                synthesizer.SpeakAsyncCancelAll()
                uebersetzungsAuswahlAktiv = False
                uebersetzungsAuswahlTcs.TrySetResult(True)
                Return True
            End If
            If keyData = Keys.Escape Then
                synthesizer.SpeakAsyncCancelAll()
                ' Only the Escape path also clears systemMeldungAktiv.
                systemMeldungAktiv = False
                uebersetzungsAuswahlAktiv = False
                uebersetzungsAuswahlTcs.TrySetResult(False)
                Return True
            End If
        End If

        ' While a page delete confirmation is pending, every key is swallowed. Enter deletes,
        ' Escape cancels, and any other key is ignored with the confirmation still pending.
        If seiteLoeschenBestaetigungAktiv Then
            If keyData = Keys.Enter Then
                synthesizer.SpeakAsyncCancelAll()
                seiteLoeschenBestaetigungAktiv = False
                LoescheAktuelleSeite()
            ElseIf keyData = Keys.Escape Then
                synthesizer.SpeakAsyncCancelAll()
                seiteLoeschenBestaetigungAktiv = False
                SageSystemMeldung(LISA6.Systemtexte.MSG_DELETE_CANCELLED, False)
            End If
            Return True
        End If

        ' Archive delete confirmation works like the page version and also swallows every key. On
        ' Enter the selected text file and its matching info file are removed.
        If archivLoeschenBestaetigungAktiv Then
            If keyData = Keys.Enter Then
                synthesizer.SpeakAsyncCancelAll()
                archivLoeschenBestaetigungAktiv = False
                ' Uses the archivIndex that was current when Delete was pressed. The file list is
                ' not reloaded between the question and the answer.
                Dim txtDatei As String = archivDateien(archivIndex)
                Dim infoDatei As String = Path.ChangeExtension(txtDatei, ".info")
                File.Delete(txtDatei)
                If File.Exists(infoDatei) Then
                    File.Delete(infoDatei)
                End If
                archivDateien.RemoveAt(archivIndex)
                If archivDateien.Count = 0 Then
                    archivIndex = -1
                    archivAktiv = False
                    SageSystemMeldung(LISA6.Systemtexte.MSG_FILE_DELETED_ARCHIVE_EMPTY, False)
                Else
                    ' After removal the index wraps to the first file if it now points past the
                    ' end. With three files, deleting file 3 (index 2) leaves two files, the index
                    ' becomes 0, and file 1 is announced.
                    If archivIndex >= archivDateien.Count Then
                        archivIndex = 0
                    End If
                    SageSystemMeldung(LISA6.Systemtexte.MSG_FILE_DELETED_NUMBER.Replace("{file}", (archivIndex + 1).ToString()), False)
                End If
            ElseIf keyData = Keys.Escape Then
                synthesizer.SpeakAsyncCancelAll()
                archivLoeschenBestaetigungAktiv = False
                SageSystemMeldung(LISA6.Systemtexte.MSG_DELETE_CANCELLED, False)
            End If
            Return True
        End If

        Select Case keyData
            Case Keys.Insert
                synthesizer.SpeakAsyncCancelAll()
                systemMeldungAktiv = False
                scanOhneSpeichernBestaetigungAktiv = False
                SpeichereTextImArchiv()
                Return True

            Case Keys.Home
                BrichOffeneUebersetzungsAktionAb()
                ' Home reloads the archive from disk, sorted by file creation time with the oldest
                ' first, and selects the first file. An empty folder gives archivIndex -1.
                archivDateien = Directory.GetFiles(archivPfad, "*.txt").OrderBy(Function(f) File.GetCreationTime(f)).ToList()
                archivAktiv = True
                archivIndex = If(archivDateien.Count > 0, 0, -1)
                aktuellerModus = ProgrammModus.Archivmodus
                lbMode.Text = LISA6.Systemtexte.STATUS_ARCHIVE
                If archivDateien.Count > 0 Then
                    Dim seiten As Integer = 1
                    ' The page count comes from a "Seiten=" line in the file's info file. The text
                    ' after the seven-character prefix is parsed, so "Seiten=3" gives 3. Without
                    ' an info file or such a line, 1 is announced.
                    Dim infoDatei As String = Path.ChangeExtension(archivDateien(archivIndex), ".info")
                    If File.Exists(infoDatei) Then
                        For Each zeile As String In File.ReadAllLines(infoDatei, Encoding.UTF8)
                            If zeile.StartsWith("Seiten=") Then
                                Integer.TryParse(zeile.Substring(7), seiten)
                                Exit For
                            End If
                        Next
                    End If
                    SageSystemMeldung(LISA6.Systemtexte.MSG_ARCHIVE_FILE_PAGES.Replace("{file}", "1").Replace("{pages}", seiten.ToString()), False)
                Else
                    SageSystemMeldung(LISA6.Systemtexte.MSG_ARCHIVE_EMPTY, False)
                End If
                Return True

            ' NumPad0, NumPad2, NumPad5 and Enter go to the asynchronous handler. Its task is not
            ' awaited, so ProcessCmdKey returns at once.
            Case Keys.NumPad0
                synthesizer.SpeakAsyncCancelAll()
                VerarbeiteTastendruckAsync(Keys.NumPad0)
                Return True

            Case Keys.NumPad1
                synthesizer.SpeakAsyncCancelAll()
                VerarbeiteNavigation(Keys.NumPad1)
                Return True

            Case Keys.NumPad2
                synthesizer.SpeakAsyncCancelAll()
                VerarbeiteTastendruckAsync(Keys.NumPad2)
                Return True

            Case Keys.NumPad3
                synthesizer.SpeakAsyncCancelAll()
                VerarbeiteNavigation(Keys.NumPad3)
                Return True

            ' NumPad4 and NumPad6 only start tmrSpulen. Whether this was a single step or a held
            ' scroll is decided in tmrSpulen_Tick once the key is released. Auto-repeat key
            ' messages are ignored while the timer runs.
            Case Keys.NumPad4
                If Not tmrSpulen.Enabled Then
                    synthesizer.SpeakAsyncCancelAll()
                    spulRichtung = -1
                    spulHatBewegt = False
                    tmrSpulen.Start()
                End If
                Return True

            Case Keys.NumPad5
                VerarbeiteTastendruckAsync(Keys.NumPad5)
                Return True

            Case Keys.NumPad6
                If Not tmrSpulen.Enabled Then
                    synthesizer.SpeakAsyncCancelAll()
                    spulRichtung = 1
                    spulHatBewegt = False
                    tmrSpulen.Start()
                End If
                Return True

            Case Keys.NumPad7
                cbSatzzeichen.Checked = Not cbSatzzeichen.Checked
                ' Toggling punctuation is announced except while lbMode shows the reading status,
                ' so reading is not interrupted.
                If lbMode.Text <> LISA6.Systemtexte.STATUS_READING Then
                    SageSystemMeldung(If(cbSatzzeichen.Checked, LISA6.Systemtexte.MSG_PUNCTUATION_ON, LISA6.Systemtexte.MSG_PUNCTUATION_OFF), False)
                End If
                Return True

            Case Keys.NumPad8
                RotiereFarbSchema()
                Return True

            Case Keys.NumPad9
                SageBlattlageAn()
                Return True

            Case Keys.Multiply
                NaechsteStimmeFuerSprache()
                Return True

            Case Keys.Up
                ' Up and Down only step through the archive while it is open and holds files. They
                ' wrap at both ends. In any other case they leave the Select and reach the default
                ' key handling at the end.
                If archivAktiv AndAlso archivDateien.Count > 0 Then
                    archivIndex -= 1
                    If archivIndex < 0 Then
                        archivIndex = archivDateien.Count - 1
                    End If
                    Dim seiten As Integer = 1
                    Dim infoDatei As String = Path.ChangeExtension(archivDateien(archivIndex), ".info")
                    If File.Exists(infoDatei) Then
                        For Each zeile As String In File.ReadAllLines(infoDatei, Encoding.UTF8)
                            If zeile.StartsWith("Seiten=") Then
                                Integer.TryParse(zeile.Substring(7), seiten)
                                Exit For
                            End If
                        Next
                    End If
                    SageSystemMeldung(LISA6.Systemtexte.MSG_ARCHIVE_FILE_PAGES.Replace("{file}", (archivIndex + 1).ToString()).Replace("{pages}", seiten.ToString()), False)
                    Return True
                End If

            Case Keys.Down
                If archivAktiv AndAlso archivDateien.Count > 0 Then
                    archivIndex += 1
                    If archivIndex >= archivDateien.Count Then
                        archivIndex = 0
                    End If
                    Dim seiten As Integer = 1
                    Dim infoDatei As String = Path.ChangeExtension(archivDateien(archivIndex), ".info")
                    If File.Exists(infoDatei) Then
                        For Each zeile As String In File.ReadAllLines(infoDatei, Encoding.UTF8)
                            If zeile.StartsWith("Seiten=") Then
                                Integer.TryParse(zeile.Substring(7), seiten)
                                Exit For
                            End If
                        Next
                    End If
                    SageSystemMeldung(LISA6.Systemtexte.MSG_ARCHIVE_FILE_PAGES.Replace("{file}", (archivIndex + 1).ToString()).Replace("{pages}", seiten.ToString()), False)
                    Return True
                End If

            Case Keys.Delete
                ' Delete first asks about the selected archive file. Outside the archive it asks
                ' about the current page, but only when there is more than one page. Otherwise the
                ' key goes on to the default handling.
                If archivAktiv AndAlso archivIndex >= 0 AndAlso archivIndex < archivDateien.Count Then
                    archivLoeschenBestaetigungAktiv = True
                    SageSystemMeldung(LISA6.Systemtexte.MSG_FILE_DELETE_CONFIRM.Replace("{file}", (archivIndex + 1).ToString()), True)
                    Return True
                End If
                If seitenAnzahl > 1 Then
                    seiteLoeschenBestaetigungAktiv = True
                    SageSystemMeldung(LISA6.Systemtexte.MSG_PAGE_DELETE_CONFIRM, True)
                    Return True
                End If

            Case Keys.Divide
                cbADF.Checked = Not cbADF.Checked
                If lbMode.Text <> LISA6.Systemtexte.STATUS_READING Then
                    If cbADF.Checked Then
                        SageSystemMeldung(LISA6.Systemtexte.MSG_ADF_AUTOMATIC, False)
                    Else
                        SageSystemMeldung(LISA6.Systemtexte.MSG_FLATBED, False)
                    End If
                End If
                Return True

            Case Keys.Enter
                ' In the archive, Enter loads the selected file into the reader and leaves archive
                ' browsing. archivIndex is left unchanged.
                If archivAktiv AndAlso archivIndex >= 0 AndAlso archivIndex < archivDateien.Count Then
                    archivAktiv = False
                    LadeDateiInReader(archivDateien(archivIndex))
                    Return True
                End If
                synthesizer.SpeakAsyncCancelAll()
                ' Speak is synchronous, so the capture message finishes before
                ' VerarbeiteTastendruckAsync starts.
                synthesizer.Speak(LISA6.Systemtexte.MSG_SOURCE_CAPTURE)
                VerarbeiteTastendruckAsync(Keys.Enter)
                Return True

            Case Keys.Add
                ' With the camera as source, a new preview is always created and marked to append
                ' its page. Focusing it is posted with BeginInvoke so it runs after the current
                ' key message has been processed.
                If rbCamera.Checked Then
                    Dim vorschau As New CamPreview()
                    vorschau.SeiteAnfuegen = True
                    vorschau.Show(Me)
                    BeginInvoke(New Action(Sub()
                                               vorschau.BringToFront()
                                               vorschau.Activate()
                                               vorschau.Focus()
                                           End Sub))
                Else
                    SeiteAnfuegen()
                End If
                Return True

            Case Keys.Subtract
                SeiteVorAktuellerSeiteEinfuegen()
                Return True

            Case Keys.PageUp
                ' Records whether reading was active before page scrolling starts. It then calls
                ' the tick handler directly, so the first page step happens at once and not one
                ' interval later.
                If Not tmrSeitenSpulen.Enabled Then
                    seitenSpulWarAmLesen = (aktuellerModus = ProgrammModus.Vorlesemodus)
                    seitenSpulGrenzeErreicht = False
                    synthesizer.SpeakAsyncCancelAll()
                    seitenSpulRichtung = -1
                    tmrSeitenSpulen.Start()
                    tmrSeitenSpulen_Tick(Nothing, EventArgs.Empty)
                End If
                Return True

            Case Keys.PageDown
                If Not tmrSeitenSpulen.Enabled Then
                    seitenSpulWarAmLesen = (aktuellerModus = ProgrammModus.Vorlesemodus)
                    seitenSpulGrenzeErreicht = False
                    synthesizer.SpeakAsyncCancelAll()
                    seitenSpulRichtung = 1
                    tmrSeitenSpulen.Start()
                    tmrSeitenSpulen_Tick(Nothing, EventArgs.Empty)
                End If
                Return True

            Case Keys.Decimal
                synthesizer.SpeakAsyncCancelAll()
                GrundeinstellungenWiederherstellen()
                Return True

            Case Keys.F1
                ' The language analysis only opens when sentences exist.
                If saetze IsNot Nothing AndAlso saetze.Length > 0 Then
                    ZeigeSprachAnalyseTest(erkannteSpracheKuerzel)
                End If
                Return True

            Case Keys.F10
                SageSystemMeldung("LISA6, " & My.Application.Info.Version.ToString(), True)
                Return True

            Case Keys.F12
                ' The panel setting is flipped and saved to the user settings before the panel is
                ' updated.
                My.Settings.myTPanel1 = Not My.Settings.myTPanel1
                My.Settings.Save()
                AktualisiereTPanel1()
                Return True

            Case Keys.Escape
                synthesizer.SpeakAsyncCancelAll()
                ' The exit message is spoken in a voice chosen for the interface culture. Speak
                ' blocks until it is finished, so the message is heard in full before
                ' Application.Exit.
                AktualisiereSprachParameter()
                WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
                synthesizer.Speak(LISA6.Systemtexte.MSG_APP_EXIT)
                Application.Exit()
                Return True
        End Select

        ' Keys that no branch above consumed, including Up, Down and Delete when their conditions
        ' fail, get the default form handling.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub tmrSpulen_Tick(sender As Object, e As EventArgs) Handles tmrSpulen.Tick
        Dim tasteGedrueckt As Boolean = False
        ' Checks whether the key that started scrolling is still held, based on the direction
        ' stored when the timer started.
        If spulRichtung = -1 Then
            tasteGedrueckt = (GetAsyncKeyState(Keys.NumPad4) And &H8000) <> 0
        ElseIf spulRichtung = 1 Then
            tasteGedrueckt = (GetAsyncKeyState(Keys.NumPad6) And &H8000) <> 0
        End If

        ' On release the state is copied into locals and cleared before the follow-up call, so the
        ' next press starts clean. If a text boundary was reached, nothing more happens. A press
        ' that moved nothing counts as a single navigation step. After a held scroll that moved,
        ' reading restarts from the new sentence.
        If Not tasteGedrueckt Then
            Dim grenzeWarErreicht As Boolean = spulGrenzeErreicht
            Dim richtung As Integer = spulRichtung
            Dim hatBewegt As Boolean = spulHatBewegt
            tmrSpulen.Stop()
            spulRichtung = 0
            spulGrenzeErreicht = False
            spulHatBewegt = False
            If Not grenzeWarErreicht Then
                If Not hatBewegt Then
                    If richtung = -1 Then
                        VerarbeiteNavigation(Keys.NumPad4)
                    ElseIf richtung = 1 Then
                        VerarbeiteNavigation(Keys.NumPad6)
                    End If
                Else
                    StarteLesen()
                End If
            End If
        ElseIf Not spulGrenzeErreicht Then
            If spulRichtung = -1 Then
                ' If scrolling starts on sentence 0, nothing moves and no boundary is flagged, so
                ' on release this counts as a single NumPad4 step.
                If aktuellerSatzIndex > 0 Then
                    aktuellerSatzIndex -= 1
                    spulHatBewegt = True
                    UpdateSatzStartInRTB()
                    wortIndexImSatz = 0
                    SpieleSpulSound()
                    ' The pattern finds whole words in the sentence. The match index is relative
                    ' to the sentence, so satzStartInRTB, refreshed just before, is added. A
                    ' sentence starting at 120 whose first word is at index 0 and has length 4
                    ' highlights 4 characters from 120.
                    Dim woerter As MatchCollection = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                    If woerter.Count > 0 Then
                        HighlightWort(satzStartInRTB + woerter(0).Index, woerter(0).Length)
                    End If
                    If aktuellerSatzIndex = 0 Then
                        spulGrenzeErreicht = True
                        ' Reaching the first sentence stops the scroll sound before the boundary
                        ' is announced.
                        My.Computer.Audio.Stop()
                        SageSystemMeldung(LISA6.Systemtexte.MSG_TEXT_START, True)
                    End If
                End If
            ElseIf spulRichtung = 1 AndAlso aktuellerSatzIndex < saetze.Length - 1 Then
                aktuellerSatzIndex += 1
                spulHatBewegt = True
                UpdateSatzStartInRTB()
                wortIndexImSatz = 0
                SpieleSpulSound()
                Dim woerter As MatchCollection = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                If woerter.Count > 0 Then
                    HighlightWort(satzStartInRTB + woerter(0).Index, woerter(0).Length)
                End If
                ' Reaching the last sentence stops the scroll sound before the end is announced.
                ' Later ticks do nothing until the key is released.
                If aktuellerSatzIndex = saetze.Length - 1 Then
                    spulGrenzeErreicht = True
                    My.Computer.Audio.Stop()
                    SageSystemMeldung(LISA6.Systemtexte.MSG_TEXT_END, True)
                End If
            End If
        End If
    End Sub
End Class
