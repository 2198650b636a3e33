' Handles voice selection, stored settings, colour schemes and the import of text and Word files
' into the reader of the main form. Voice preferences are kept as a "LANG=VoiceName;..." string in
' My.Settings: LadeStimmen reads it, and NaechsteStimmeFuerSprache or a user pick in cbVoices
' rewrites it. The flags stimmenWerdenGeladen and stimmeProgrammgesteuert stop changes the code
' makes to cbVoices from being handled as user choices. Colour scheme and inversion also go into a
' key=value file at settingsPfad, written on closing and read back by LadeLokaleEinstellungen.
' Importing a file flattens its text, splits it into sentences, restores page starts and a
' bookmark from a matching .info file, builds the speech sections, then announces the document and
' starts reading.
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Speech.Synthesis
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Management
Imports Microsoft.Web.WebView2.Core

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the voice list and preselects a voice in three steps: the last voice the user
    ''' picked by hand (enabled and matched by name), otherwise the first installed voice of the UI
    ''' language, otherwise the first list entry. stimmenWerdenGeladen is set for the whole run so
    ''' cbVoices_SelectedIndexChanged ignores the selections made here.
    ''' </summary>
    Private Sub LadeStimmen()
        ' -- bevorzugte Stimmen aus Properties laden --
        stimmenWerdenGeladen = True
        ' The Finally clears the loading flag even if an exception occurs, so later user picks in
        ' cbVoices are still handled.
        Try
            BevorzugteStimmen.Clear()
            If Not String.IsNullOrWhiteSpace(My.Settings.myVoicePrefs) Then
                ' Each pair looks like "DE=Voice Name". Pairs that do not split into exactly two
                ' parts are dropped, and keys are uppercased to match the lookups in
                ' NaechsteStimmeFuerSprache.
                For Each Paar In My.Settings.myVoicePrefs.Split(";"c)
                    Dim Teile = Paar.Split("="c)
                    If Teile.Length = 2 Then BevorzugteStimmen(Teile(0).ToUpper()) = Teile(1)
                Next
            End If

            '-- Sprachen in cbVoices eintragen --
            cbVoices.Items.Clear()
            ' List entries use the format "XX | short name", which cbVoices_SelectedIndexChanged
            ' later splits on "|". Names ending in " Desktop" are not listed at all.
            For Each Voice In synthesizer.GetInstalledVoices().Where(Function(x) x.Enabled)
                Dim Kurz = Voice.VoiceInfo.Name.Replace("Microsoft ", "")
                If Not Kurz.EndsWith(" Desktop", StringComparison.OrdinalIgnoreCase) Then
                    cbVoices.Items.Add($"{Voice.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper()} | {Kurz}")
                End If
            Next
            '-- Vorauswahl nach zuletzt manuell gewählter Stimme --
            Dim Aktuell As System.Speech.Synthesis.InstalledVoice = synthesizer.GetInstalledVoices() _
                         .FirstOrDefault(Function(v) v.Enabled AndAlso
                                                    Not String.IsNullOrWhiteSpace(My.Settings.myLastManualVoice) AndAlso
                                                    v.VoiceInfo.Name.Equals(My.Settings.myLastManualVoice,
                                                                            StringComparison.OrdinalIgnoreCase))
            ' Fallback -> erste Installierte mit UI-Sprache
            If Aktuell Is Nothing Then
                Dim Lang = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper()
                Aktuell = synthesizer.GetInstalledVoices() _
                          .FirstOrDefault(Function(v) v.VoiceInfo.Culture.TwoLetterISOLanguageName.Equals(Lang, StringComparison.OrdinalIgnoreCase))
            End If
            If Aktuell IsNot Nothing Then
                SetzeLisaUICulture(Aktuell.VoiceInfo.Culture)
                synthesizer.SelectVoice(Aktuell.VoiceInfo.Name)
                lblCulture.Text = Aktuell.VoiceInfo.Culture.Name
                ' Index in cbVoices suchen und auswählen
                Dim suchzeichenfolge As String = $"{Aktuell.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper()} | {Aktuell.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "")}"
                Dim idx As Integer = cbVoices.Items.IndexOf(suchzeichenfolge)
                If idx >= 0 Then
                    cbVoices.SelectedIndex = idx
                End If
            ElseIf cbVoices.Items.Count > 0 Then
                cbVoices.SelectedIndex = 0
            End If
        Finally
            stimmenWerdenGeladen = False
        End Try

    End Sub

    ''' <summary>
    ''' Stops speech at once and resets the text, the preview image and all section state, so the
    ''' form is back in its ready state.
    ''' </summary>
    Private Sub StopUndLeereAlles()
        ' Vorlesen sofort stoppen
        synthesizer.SpeakAsyncCancelAll()
        systemMeldungAktiv = False

        ' OCR-Text und Bild entfernen
        rtbOCR.Clear()
        If pbPreview.Image IsNot Nothing Then
            ' The image is disposed before the reference is dropped so its resources are released
            ' right away.
            pbPreview.Image.Dispose()
            pbPreview.Image = Nothing
        End If

        ' Sprechabschnitts- und Satzmarken zurücksetzen
        ResetNavigationsMarken()
        aktuellerSprechAbschnittIndex = -1
        aktuellerSprechAbschnitt = Nothing
        sprechAbschnittAktiv = False

        ' Abschnitte löschen
        sprechAbschnitte.Clear()

        lbMode.Text = LISA6.Systemtexte.STATUS_READY

    End Sub

    ''' <summary>
    ''' Returns True if any installed voice's two-letter culture code equals lang, ignoring case.
    ''' Enabled state is not checked here.
    ''' </summary>
    Private Function PrüfeObStimmeInstalliert(lang As String) As Boolean
        Return synthesizer.GetInstalledVoices() _
           .Any(Function(v) v.VoiceInfo.Culture.TwoLetterISOLanguageName.Equals(lang, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Each call moves one step through a cycle of normal and inverted states: first the current
    ''' scheme is inverted, then the next scheme is shown uninverted. Example: scheme 5 inverted
    ''' goes to scheme 0 normal, so the six schemes give twelve states.
    ''' </summary>
    Private Sub RotiereFarbSchema()
        If Not istInvertiert Then
            istInvertiert = True
        Else
            istInvertiert = False
            aktuellesSchema = CType(((CInt(aktuellesSchema) + 1) Mod 6), FarbSchema)
        End If
        WendeFarbSchemaAn()
    End Sub

    ''' <summary>
    ''' Cycles to the next installed voice for the detected document language and stores it as the
    ''' preferred voice for that language. The voice is switched and announced at once only outside
    ''' reading mode; in reading mode only the preference changes.
    ''' </summary>
    Private Sub NaechsteStimmeFuerSprache()
        Dim istVorlesemodus As Boolean = (aktuellerModus = ProgrammModus.Vorlesemodus)
        ' Only the language part is used, for example "de-DE" becomes "DE", which matches the
        ' uppercase keys in BevorzugteStimmen.
        Dim lang As String = erkannteSpracheKuerzel.Split("-"c)(0).ToUpper()
        Dim passendeStimmen = synthesizer.GetInstalledVoices().Where(Function(v) v.VoiceInfo.Culture.TwoLetterISOLanguageName.Equals(lang, StringComparison.OrdinalIgnoreCase)).ToList()

        If passendeStimmen.Count <= 1 Then Exit Sub ' Keine Wechselmöglichkeit

        ' Aktuell gewählte Stimme merken
        Dim aktuellerStimmName As String = synthesizer.Voice.Name
        ' A stored preference wins over the synthesizer's current voice as the starting point of
        ' the cycle.
        If BevorzugteStimmen.ContainsKey(lang) Then
            aktuellerStimmName = BevorzugteStimmen(lang)
        End If
        Dim currentIndex As Integer = passendeStimmen.FindIndex(Function(v) v.VoiceInfo.Name = aktuellerStimmName)
        ' Wraps around the list. Example: with 3 voices and the current one at index 2, (2+1) Mod
        ' 3 = 0; if the current voice is not in the list, the cycle starts at 0.
        Dim nextIndex As Integer = If(currentIndex >= 0, (currentIndex + 1) Mod passendeStimmen.Count, 0)
        Dim nextVoice As System.Speech.Synthesis.InstalledVoice = passendeStimmen(nextIndex)

        ' Neue Stimme als bevorzugt merken

        BevorzugteStimmen(lang) = nextVoice.VoiceInfo.Name

        My.Settings.myVoicePrefs = String.Join(";", BevorzugteStimmen.Select(Function(x) x.Key & "=" & x.Value))
        My.Settings.Save()

        ' ComboBox und System aktualisieren
        Dim neueKurz = lang & " | " & nextVoice.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "")
        Dim idx = cbVoices.Items.IndexOf(neueKurz)
        If idx >= 0 Then
            Try
                ' Keeps the selection handler from treating this as a manual pick, which would
                ' overwrite myLastManualVoice and start its own voice switch.
                stimmeProgrammgesteuert = True   ' << Merken dass der Wechsel nicht vom User kommt
                cbVoices.SelectedIndex = idx
            Finally
                stimmeProgrammgesteuert = False
            End Try
        End If

        ' Außerhalb des Vorlesemodus sofort wechseln
        If Not istVorlesemodus Then
            synthesizer.SpeakAsyncCancelAll()
            ' Stimme sofort wechseln
            AktualisiereSprachParameter()   '!! Wichtig: Stimme und Geschwind
            synthesizer.SelectVoice(nextVoice.VoiceInfo.Name)
            lblCulture.Text = nextVoice.VoiceInfo.Culture.Name
            Dim sprach As String = Globalization.CultureInfo.GetCultureInfo(nextVoice.VoiceInfo.Culture.TwoLetterISOLanguageName).NativeName
            Dim stimme As String = nextVoice.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "")
            ' Says the language's native name and the short voice name as audible feedback.
            synthesizer.SpeakAsync($"{sprach}, {stimme}")
        End If
    End Sub

    ''' <summary>
    ''' Reads only the ColorScheme and Inverted keys from the local settings file; the other keys
    ''' written on closing are skipped. Schemes outside 0 to 5 are ignored, and a line that throws
    ''' is skipped without stopping the rest.
    ''' </summary>
    Private Sub LadeLokaleEinstellungen()
        If File.Exists(settingsPfad) Then

            Dim lines = File.ReadAllLines(settingsPfad)
            For Each zeile In lines
                Try
                    Dim teile = zeile.Split("="c)
                    If teile.Length < 2 Then Continue For

                    Select Case teile(0)
                        Case "ColorScheme"
                            Dim val As Integer
                            If Integer.TryParse(teile(1), val) AndAlso val >= 0 AndAlso val <= 5 Then
                                aktuellesSchema = CType(val, FarbSchema)
                            End If

                        Case "Inverted"
                            ' Form1_FormClosing writes the Boolean as "True" or "False", so the
                            ' value is compared in lower case.
                            istInvertiert = (teile(1).Trim.ToLower = "true")

                    End Select
                Catch
                End Try
            Next
            WendeFarbSchemaAn()
        End If
    End Sub

    ''' <summary>
    ''' Writes all local settings to settingsPfad as key=value lines. Any exception is swallowed so
    ''' that closing the form is never blocked by a write error.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine($"Vol={tbVolume.Value}")
            sb.AppendLine($"Spd={tbSpeed.Value}")
            sb.AppendLine($"FontSize={tbFontSize.Value}")
            sb.AppendLine($"ColorScheme={CInt(aktuellesSchema)}")
            sb.AppendLine($"Inverted={istInvertiert}")
            sb.AppendLine($"Source={If(rbScanner.Checked, "Scanner", "Camera")}")                            ' "Scanner" oder "Camera"
            IO.File.WriteAllText(settingsPfad, sb.ToString())
        Catch
        End Try
    End Sub


    Private Sub btnTextImport_Click(sender As Object, e As EventArgs) Handles btnTextImport.Click
        Using ofd As New OpenFileDialog
            ofd.Title = LISA6.Systemtexte.DIALOG_OPEN_TEXT_TITLE
            ofd.Filter = LISA6.Systemtexte.DIALOG_OPEN_TEXT_FILTER
            ofd.Multiselect = False
            If ofd.ShowDialog <> DialogResult.OK Then Exit Sub
            LadeDateiInReader(ofd.FileName)
        End Using
    End Sub


    ''' <summary>
    ''' Loads a .txt, .doc or .docx file into the reader and starts reading it. Any exception along
    ''' the way is shown as a load error message instead of being thrown.
    ''' </summary>
    Private Sub LadeDateiInReader(dateiname As String)
        Try
            aktuelleArchivDatei = dateiname
            synthesizer.SpeakAsyncCancelAll()
            aktuellerModus = ProgrammModus.Stoppmodus
            AktualisiereSprachParameter()
            WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
            ' Speak is synchronous, so the loading message is fully spoken before the file is
            ' read.
            synthesizer.Speak(LISA6.Systemtexte.MSG_FILE_LOADING)
            rtbOCR.Clear()
            ResetNavigationsMarken()

            Dim dateiText As String = ""

            Select Case Path.GetExtension(dateiname).ToLower
                Case ".txt"
                    ' UTF-8, as Encoding.Default is on .NET 8 (on .NET Framework it is the ANSI code page).
                    dateiText = File.ReadAllText(dateiname, Encoding.UTF8)
                Case ".doc", ".docx"
                    dateiText = LadeWordText(dateiname)
                Case Else
                    MessageBox.Show(LISA6.Systemtexte.MSG_UNSUPPORTED_FILE_FORMAT)
                    Exit Sub
            End Select

            ' Line breaks and tabs become spaces and runs of whitespace collapse to one space, so
            ' the whole file becomes one line of text. Sentence indexes in the .info file refer to
            ' the sentences of this flattened text.
            dateiText = System.Text.RegularExpressions.Regex.Replace(dateiText, "[\r\n\t]+", " ")
            dateiText = System.Text.RegularExpressions.Regex.Replace(dateiText, "\s{2,}", " ").Trim()
            If String.IsNullOrWhiteSpace(dateiText) Then
                MessageBox.Show(LISA6.Systemtexte.MSG_NO_READABLE_TEXT)
                Exit Sub
            End If
            rtbOCR.Text = dateiText

            ' -- Jetzt die Sätze bestimmen!
            saetze = ZerlegeSaetzeEinheitlich(dateiText)
            Dim infoPath As String = IO.Path.ChangeExtension(dateiname, ".info")
            Dim letzteLesephrase As Integer = 0
            seitenAnzahl = 1
            seitenStartSaetze.Clear()
            seitenStartSaetze.Add(0)
            ' The .info file next to the document holds "Seiten=", a ";"-separated
            ' "SeitenStartSaetze=" list and "LesezeichenSatz=". The Substring offsets 7, 18 and 16
            ' are the lengths of these prefixes. Without the file there is one page starting at
            ' sentence 0.
            If File.Exists(infoPath) Then
                Dim infoLines = File.ReadAllLines(infoPath, System.Text.Encoding.UTF8)
                For Each zeile In infoLines
                    If zeile.StartsWith("Seiten=") Then
                        Integer.TryParse(zeile.Substring(7), seitenAnzahl)
                    End If
                    If zeile.StartsWith("SeitenStartSaetze=") Then
                        seitenStartSaetze.Clear()
                        Dim parts = zeile.Substring(18).Split(";"c)
                        For Each teil In parts
                            Dim i As Integer
                            If Integer.TryParse(teil, i) Then seitenStartSaetze.Add(i)
                        Next
                    End If
                    If zeile.StartsWith("LesezeichenSatz=") Then
                        Integer.TryParse(zeile.Substring(16), letzteLesephrase)
                    End If
                Next
            End If

            erkannteSpracheKuerzel = BestimmeSpracheUltraPräzise(dateiText, "de-DE")
            AktualisiereSatzSprachenMitKontext(erkannteSpracheKuerzel)

            ' -- Alle Sätze analysieren und mlSatzAbschnitte vorbereiten --
            mlSatzAbschnitte.Clear()
            For i As Integer = 0 To saetze.Length - 1
                ' Uses satzSprachen as a list parallel to saetze, so it needs one entry for each
                ' sentence index.
                mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
            Next

            ' -- Sprechabschnitte komplett neu analysieren --
            sprechAbschnitte.Clear()
            sprechAbschnitte.AddRange(AnalysiereSprechAbschnitteFuerSeite(dateiText, 0, 0, erkannteSpracheKuerzel, 0))

            ' Seitenindex für jeden Abschnitt ermitteln
            For Each part In sprechAbschnitte
                part.SeitenIndex = 0
                ' Searches page starts from the last one backwards and takes the first start that
                ' is not after the section's sentence; this relies on ascending start values.
                ' Example: starts 0, 12, 30 and SatzIndex 15 give page 1.
                For i As Integer = seitenStartSaetze.Count - 1 To 0 Step -1
                    If part.SatzIndex >= seitenStartSaetze(i) Then
                        part.SeitenIndex = i
                        Exit For
                    End If
                Next
            Next

            ResetNavigationsMarken()
            aktuellerSprechAbschnittIndex = -1
            aktuellerSprechAbschnitt = Nothing
            sprechAbschnittAktiv = False
            endScrollAktiv = False

            If saetze.Length > 0 Then
                ' Clamps the bookmark to a valid sentence and then steps back three sentences.
                ' Example: bookmark 50 with 40 sentences gives 39, then 36; bookmark 2 gives 0.
                Dim idx As Integer = Math.Min(Math.Max(0, letzteLesephrase), saetze.Length - 1)
                ' -3 für 3 Sätze zurück, um den Lesemodus zu sichern
                idx = Math.Max(0, idx - 3)
                aktuellerSatzIndex = idx
                wortIndexImSatz = 0
                UpdateSatzStartInRTB()
                letzterHighlightStart = -1
                letzteHighlightLaenge = -1
            End If

            WendeFarbSchemaAn()

            ' Die Darstellungsseite bestimmen
            ZeigeSeitenanfangOben()

            'Anschließend Lesen starten
            If PrüfeObStimmeInstalliert(erkannteSpracheKuerzel) Then
                tmrUebersetzung.Stop()
                Dim aktuelleSeite As Integer = ErmittleAktuelleSeite() + 1  ' Anzeige ab 1
                ' A start at sentence 0 gets the "loaded" message with only the page count;
                ' otherwise the message also names the 1-based current page.
                If aktuellerSatzIndex = 0 Then
                    SageSystemMeldung(LISA6.Systemtexte.MSG_DOCUMENT_LOADED_START.Replace("{pages}", seitenAnzahl.ToString()), True)
                Else
                    SageSystemMeldung(
       LISA6.Systemtexte.MSG_DOCUMENT_LOADED_PAGE _
           .Replace("{pages}", seitenAnzahl.ToString()) _
           .Replace("{page}", aktuelleSeite.ToString()),
       True)
                End If

                StarteLesen()
            Else
                tmrUebersetzung.Stop()
                SageSystemMeldung(LISA6.Systemtexte.MSG_VOICE_UNAVAILABLE, False)
            End If
        Catch ex As Exception
            MessageBox.Show(LISA6.Systemtexte.MSG_FILE_LOAD_ERROR.Replace("{error}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the document through late-bound COM with Word hidden and read-only and returns its
    ''' whole text. The Finally closes the document without saving, quits Word and releases both COM
    ''' objects even if opening fails. Exceptions still reach the caller's catch.
    ''' </summary>
    Private Function LadeWordText(dateiname As String) As String
        Dim wordApp As Object = Nothing
        Dim wordDoc As Object = Nothing
        Dim dokumentText As String
        Try
            ' Öffnen als generisches COM-Objekt, kein Microsoft.Office Referenzpaket nötig!
            wordApp = CreateObject("Word.Application")
            wordApp.Visible = False
            wordDoc = wordApp.Documents.Open(dateiname, ReadOnly:=True)
            dokumentText = wordDoc.Content.Text
        Finally
            If wordDoc IsNot Nothing Then
                wordDoc.Close(False)
                If Marshal.IsComObject(wordDoc) Then Marshal.ReleaseComObject(wordDoc)
            End If
            If wordApp IsNot Nothing Then
                wordApp.Quit()
                If Marshal.IsComObject(wordApp) Then Marshal.ReleaseComObject(wordApp)
            End If
        End Try
        Return dokumentText
    End Function

    Private Function IstADFModus() As Boolean
        Return cbADF.Checked
    End Function


    ''' <summary>
    ''' Resets controls, colours, stored settings and the speech language to fixed defaults, then
    ''' announces the reset. Setting tbFontSize and cbADF also runs their change handlers when the
    ''' value differs, and those handlers save settings as well.
    ''' </summary>
    Private Sub GrundeinstellungenWiederherstellen()
        ' UI-Elemente setzen
        tbVolume.Value = 15
        tbSpeed.Value = 0
        tbFontSize.Value = 24
        rbScanner.Checked = True
        cbSatzzeichen.Checked = False
        cbTranslate.Checked = False
        cbADF.Checked = False
        ' The font is only selected in the list if LadeSchriftarten found it among the installed
        ' families.
        If lbFonts.Items.Contains("Arial") Then
            lbFonts.SelectedIndex = lbFonts.Items.IndexOf("Arial")
        End If
        rtbOCR.Font = New Font("Arial", 24, FontStyle.Regular)
        rtbOCR.ForeColor = Color.White
        rtbOCR.BackColor = Color.Black
        aktuellesSchema = FarbSchema.Weiss
        istInvertiert = False

        ' # Properties zurücksetzen
        My.Settings.myVolume = 75
        My.Settings.mySpeed = 0
        My.Settings.myFontSize = 24
        My.Settings.myFontName = "Arial"
        My.Settings.myFontForeColor = Color.White
        My.Settings.myFontBackColor = Color.Black
        My.Settings.mySatzzeichen = False
        My.Settings.TranslateChecked = False
        My.Settings.myADF = False
        My.Settings.myScannerSelected = True
        My.Settings.Save()

        ' spracheinstellungen zurücksetzen
        SetzeLisaUICulture(Globalization.CultureInfo.InstalledUICulture)
        ApplySystemLanguageLabels()
        AktualisiereSprachParameter()           ' Lautstärke, Geschwindigkeit per Default
        WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())
        WendeFarbSchemaAn()
        SageSystemMeldung(LISA6.Systemtexte.MSG_RESTORE_SETTINGS, False)
    End Sub

    ''' <summary>
    ''' Handles only user picks: it does nothing while LadeStimmen fills the list or
    ''' NaechsteStimmeFuerSprache sets the selection. The picked voice becomes both the preferred
    ''' voice for its language and the voice used at the next start. Outside reading mode it also
    ''' changes the UI culture, switches the voice and announces it.
    ''' </summary>
    Private Sub cbVoices_SelectedIndexChanged(ByVal sender As Object, e As System.EventArgs) Handles cbVoices.SelectedIndexChanged
        If Not stimmenWerdenGeladen AndAlso Not stimmeProgrammgesteuert AndAlso cbVoices.SelectedIndex >= 0 Then
            Dim istVorlesemodus As Boolean = (aktuellerModus = ProgrammModus.Vorlesemodus)
            Try
                Dim ausgewaehlt = cbVoices.SelectedItem.ToString().Split("|"c)
                If ausgewaehlt.Length < 2 Then Exit Sub
                Dim kurz = ausgewaehlt(0).Trim().ToUpper()
                Dim anzeigeName = ausgewaehlt(1).Trim()
                ' Die passende System-Stimme finden
                Dim passendeStimme = synthesizer.GetInstalledVoices().FirstOrDefault(Function(v) v.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "") = anzeigeName)

                If passendeStimme Is Nothing Then Exit Sub

                ' BevorzugteStimmen ggf. aktualisieren
                BevorzugteStimmen(kurz) = passendeStimme.VoiceInfo.Name
                My.Settings.myVoicePrefs = String.Join(";", BevorzugteStimmen.Select(Function(x) x.Key & "=" & x.Value))
                My.Settings.myLastManualVoice = passendeStimme.VoiceInfo.Name ' <<< Setze Merker für späteren Programmstart
                My.Settings.Save()
                ' Sonderfall  Vorlese-Modus:
                ' Bevorzugte Sprache merken, aber keinen Neustart der Sprachausgabe auslösen
                If istVorlesemodus Then Exit Sub

                ' Culture übernehmen
                SetzeLisaUICulture(passendeStimme.VoiceInfo.Culture)
                ApplySystemLanguageLabels()

                ' geänderte Stimme übernehmen
                synthesizer.SpeakAsyncCancelAll()
                AktualisiereSprachParameter()   '!! Wichtig: Stimme und Geschwind
                synthesizer.SelectVoice(passendeStimme.VoiceInfo.Name)

                ' Live-Rückmeldung
                lblCulture.Text = passendeStimme.VoiceInfo.Culture.Name
                Dim sprach As String = Globalization.CultureInfo.GetCultureInfo(passendeStimme.VoiceInfo.Culture.TwoLetterISOLanguageName).NativeName
                synthesizer.SpeakAsync($"{sprach}, {anzeigeName}")   ' Sprache  &  Stimmen Name
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The feeder option is only offered with the scanner source. Clearing the check box here also
    ''' runs cbADF_CheckedChanged, which saves the cleared state.
    ''' </summary>
    Private Sub AktualisiereADFVerfuegbarkeit()
        cbADF.Enabled = rbScanner.Checked
        If Not rbScanner.Checked AndAlso cbADF.Checked Then
            cbADF.Checked = False
        End If
    End Sub

    Private Sub cbADF_CheckedChanged(sender As Object, e As EventArgs) Handles cbADF.CheckedChanged
        ' Aktuellen Status in den Properties sichern
        My.Settings.myADF = cbADF.Checked
        My.Settings.Save()

    End Sub

    Private Sub tbFontSize_ValueChanged(sender As Object, e As EventArgs) Handles tbFontSize.ValueChanged
        ' Mono reports the Designer's Minimum as a change while the form is built, before it has a
        ' handle; that change must not overwrite the stored size.
        If rtbOCR Is Nothing OrElse Not IsHandleCreated Then Exit Sub   ' Falls noch nicht vorhanden ist!'
        ' Schriftgröße im RichTextBox setzen
        Dim selStart = rtbOCR.SelectionStart
        Dim selLength = rtbOCR.SelectionLength

        ' Setting Font alone does not change text that already has its own font, so all text is
        ' selected and given the new font. Afterwards the user's earlier selection is restored.
        Dim neueSchrift As New Font(rtbOCR.Font.FontFamily, tbFontSize.Value, rtbOCR.Font.Style)
        rtbOCR.Font = neueSchrift
        rtbOCR.SelectAll()
        rtbOCR.SelectionFont = neueSchrift
        rtbOCR.Select(selStart, selLength)

        ' Label aktualisieren
        lbFontSize.Text = LISA6.Systemtexte.LABEL_FONT_SIZE.Replace("{value}", tbFontSize.Value.ToString())

        ' >>>  Settings sofort und dauerhaft setzen!
        My.Settings.myFontSize = tbFontSize.Value
        My.Settings.Save()

        ' Ansage der Schriftgröße nur im Modus 3 und mit Fokus
        If manuellerBedienIndex = 3 AndAlso tbFontSize.Focused Then
            ' Within 15 seconds of the last announcement only the number is spoken, so quick
            ' repeated changes stay short; otherwise the full message is spoken. The time is
            ' updated before the choice is made.
            Dim dieAnsagenInKurzerFolge As Boolean = (DateTime.Now - letzteManuelleWertAnsage).TotalSeconds <= 15
            letzteManuelleWertAnsage = DateTime.Now
            If dieAnsagenInKurzerFolge Then
                SageSystemMeldung(tbFontSize.Value.ToString(), False)
            Else
                SageSystemMeldung(LISA6.Systemtexte.MSG_FONT_SIZE_VALUE.Replace("{value}", tbFontSize.Value.ToString()), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Plays the sound in the background and returns at once. If the file is missing or playback
    ''' throws, nothing happens.
    ''' </summary>
    Private Sub SpieleNotifySound()
        Try
            Dim pfad As String = IO.Path.Combine(Application.StartupPath, "sounds", "notify.wav")
            If IO.File.Exists(pfad) Then
                My.Computer.Audio.Play(pfad, AudioPlayMode.Background)
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Same pattern as SpieleNotifySound but with the page-turn sound.
    ''' </summary>
    Private Sub SpieleSpulSound()
        Try
            Dim pfad As String = IO.Path.Combine(Application.StartupPath, "sounds", "Book_page.wav")
            If IO.File.Exists(pfad) Then
                My.Computer.Audio.Play(pfad, AudioPlayMode.Background)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Picks a greeting by hour: 0–9 morning, 10–11 noon, 12–17 day, 18–21 evening, 22–23 night.
    ''' Example: at 11:59 the hour is 11, so the noon greeting is returned.
    ''' </summary>
    Private Function GetLisaBegruessung() As String
        Dim stunde = DateTime.Now.Hour
        If stunde < 10 Then
            Return LISA6.Systemtexte.MSG_GREETING_MORNING
        ElseIf stunde < 12 Then
            Return LISA6.Systemtexte.MSG_GREETING_NOON
        ElseIf stunde < 18 Then
            Return LISA6.Systemtexte.MSG_GREETING_DAY
        ElseIf stunde < 22 Then
            Return LISA6.Systemtexte.MSG_GREETING_EVENING
        Else
            Return LISA6.Systemtexte.MSG_GREETING_NIGHT
        End If
    End Function

    Private Sub AktualisiereTPanel1()
        ' Column 1 of TPanel2 gets a fixed width: 0 pixels hides it when myTPanel1 is True,
        ' otherwise it is 300 pixels wide.
        With TPanel2.ColumnStyles(1)
            .SizeType = System.Windows.Forms.SizeType.Absolute
            If My.Settings.myTPanel1 = True Then
                .Width = 0      ' 0 Pixel breit, also unsichtbar
            Else
                .Width = 300 ' Standardbreite
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills lbFonts with the names of the installed font families;
    ''' GrundeinstellungenWiederherstellen looks up "Arial" in this list.
    ''' </summary>
    Private Sub LadeSchriftarten()
        lbFonts.Items.Clear()
        For Each f As System.Drawing.FontFamily In (New System.Drawing.Text.InstalledFontCollection).Families
            lbFonts.Items.Add(f.Name)
        Next
    End Sub

End Class
