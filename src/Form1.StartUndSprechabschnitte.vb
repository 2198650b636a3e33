' Prepares page text for speech and starts the main form. Text is split into sentences, each
' sentence is cut at quotation marks into segments with absolute character positions, and each
' segment is given a language from the shared satzSprachen list, with grundSprache as the
' fallback. The load handler applies saved settings, clamps them into slider ranges and greets the
' user. After the form is shown the licence is checked, and the user can step through the voice
' list.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

Partial Public Class Form1
    Inherits Form



#Region "Variablen"


#End Region

    ''' <summary>
    ''' Each tick only plays a 500 Hz beep lasting 120 ms.
    ''' </summary>
    Private Sub tmrUebersetzung_Tick(sender As Object, e As EventArgs) Handles tmrUebersetzung.Tick
        Console.Beep(500, 120)
    End Sub

    Private Function ZerlegeSaetzeEinheitlich(text As String) As String()

        If String.IsNullOrWhiteSpace(text) Then
            Return Array.Empty(Of String)()
        End If

        ' The group is non-capturing, so Regex.Split returns no separator pieces. For example, Er
        ' sagte: "Hallo." Dann ging er. becomes Er sagte:, then "Hallo.", then Dann ging er. The
        ' colon rule needs no whitespace, and the quote-after-punctuation rule needs an uppercase
        ' letter or quote next.
        Dim saetze As String() = Regex.Split(
        text.Trim(),
        "(?:" &
        "(?<=[.!?])\s+" &
        "|" &
        "(?<=[.!?][" & Chr(34) & ChrW(8220) & ChrW(8221) & ChrW(8222) & "])\s+(?=[\p{Lu}" & Chr(34) & ChrW(8220) & ChrW(8222) & "])" &
        "|" &
        "(?<=:)\s*(?=[" & Chr(34) & ChrW(8222) & ChrW(8220) & ChrW(8221) & "'])" &
        "|" &
        "(?<=[.!?][" & Chr(34) & ChrW(8220) & ChrW(8221) & ChrW(8222) & "])\s+(?=\()" &
        ")"
    )

        ' Removing blank pieces means callers never receive an empty sentence, and blank input
        ' returns an empty array.
        Return saetze _
        .Select(Function(s) s.Trim()) _
        .Where(Function(s) s <> "") _
        .ToArray()

    End Function

    ''' <summary>
    ''' Builds segments page by page, with positions relative to the page start plus basisStart. The
    ''' Sprache field is filled in later by AnalysiereSprechAbschnitteFuerSeite.
    ''' </summary>
    Private Function ErzeugeSprechAbschnitte(
    text As String,
    seitenIndex As Integer,
    basisStart As Integer
) As List(Of SprechAbschnitt)

        Dim abschnitte As New List(Of SprechAbschnitt)

        If String.IsNullOrWhiteSpace(text) Then
            Return abschnitte
        End If

        Dim saetze As String() = ZerlegeSaetzeEinheitlich(text)
        Dim suchPos As Integer = 0
        ' Declared outside the sentence loop, so an unclosed quote carries its quoted state into
        ' the next sentence.
        Dim zitatInSatz As Boolean = False

        For satzIndex As Integer = 0 To saetze.Length - 1

            Dim satz As String = saetze(satzIndex)

            ' Sentences are trimmed pieces of the text, so an ordinal search from suchPos finds
            ' where each one really starts. If the search fails, the segment positions fall back
            ' to suchPos.
            Dim satzStartInText As Integer = text.IndexOf(
            satz,
            suchPos,
            StringComparison.Ordinal)

            If satzStartInText < 0 Then
                satzStartInText = suchPos
            End If

            Dim abschnittsBeginn As Integer = 0

            ' The loop runs one past the end on purpose. i = satz.Length is a sentinel that
            ' flushes the last segment, and OrElse short-circuits so satz(i) is never read at that
            ' index.
            For i As Integer = 0 To satz.Length

                Dim istZitatGrenze As Boolean =
                (i = satz.Length) OrElse
                (satz(i) = Chr(34)) OrElse
                (satz(i) = ChrW(&H201E)) OrElse
                (satz(i) = ChrW(&H201C)) OrElse
                (satz(i) = ChrW(&H201D))

                If istZitatGrenze Then

                    ' Quote characters are never part of a segment. A quote at the very start of a
                    ' sentence gives length 0, so no segment is added.
                    Dim laenge As Integer = i - abschnittsBeginn

                    If laenge > 0 Then

                        Dim abschnittRoh As String =
                            satz.Substring(abschnittsBeginn, laenge)

                        ' Trimming by hand keeps startTrim, so StartPosition points at the first
                        ' non-blank character. Example: "Hallo," sagte sie. at sentence offset 10
                        ' with basisStart 100 gives Hallo, at 111 (quoted). It also gives sagte
                        ' sie. at 100+10+8+1 = 119, not quoted.
                        Dim startTrim As Integer = 0
                        While startTrim < abschnittRoh.Length AndAlso
                              Char.IsWhiteSpace(abschnittRoh(startTrim))
                            startTrim += 1
                        End While

                        Dim endeTrim As Integer = abschnittRoh.Length - 1
                        While endeTrim >= startTrim AndAlso
                              Char.IsWhiteSpace(abschnittRoh(endeTrim))
                            endeTrim -= 1
                        End While

                        If endeTrim >= startTrim Then

                            Dim getrimmterText As String =
                            abschnittRoh.Substring(startTrim, endeTrim - startTrim + 1)

                            abschnitte.Add(New SprechAbschnitt With {
                                .Text = getrimmterText,
                                .Sprache = "",
                                .StartPosition =
                                    basisStart +
                                    satzStartInText +
                                    abschnittsBeginn +
                                    startTrim,
                                .Laenge = getrimmterText.Length,
                                .SeitenIndex = seitenIndex,
                                .SatzIndex = satzIndex,
                                .IstZitat = zitatInSatz
                            })
                        End If
                    End If

                    ' Only real quote characters toggle the state and move the segment start; the
                    ' sentinel does not.
                    If i < satz.Length Then
                        zitatInSatz = Not zitatInSatz
                        abschnittsBeginn = i + 1
                    End If

                End If

            Next

            ' Moving the search past the current sentence makes repeated identical sentences map
            ' to successive occurrences instead of the first one.
            suchPos = satzStartInText + satz.Length

        Next

        Return abschnitte

    End Function
    ''' <summary>
    ''' Checks in order: missing or blank text gives grundSprache. Otherwise a clear score verdict,
    ''' or a best score above zero that strictly beats the second, decides. If not, a quoted segment
    ''' tries the ML result. Anything left falls back to grundSprache.
    ''' </summary>
    Private Function ErmittleSpracheFuerSprechAbschnitt(
    abschnitt As SprechAbschnitt,
    grundSprache As String
) As String

        If abschnitt Is Nothing Then
            Return grundSprache
        End If

        Dim text As String = abschnitt.Text.Trim()

        If text = "" Then
            Return grundSprache
        End If

        Dim bewertung As SprachBewertung = BewerteSatzSprache(text)

        If IstSatzSpracheKlar(bewertung) Then
            Return bewertung.Sprache

        ElseIf bewertung.BesterScore > 0 AndAlso
               bewertung.BesterScore > bewertung.ZweiterScore Then
            Return bewertung.Sprache
        End If

        ' Unquoted segments never reach the ML detection.
        If abschnitt.IstZitat Then
            Dim mlSprache As String = BestimmeMLSprache(text)
            If Not String.IsNullOrWhiteSpace(mlSprache) Then
                Return mlSprache
            End If
        End If

        Return grundSprache

    End Function
    Private Function AnalysiereSprechAbschnitteFuerSeite(
    text As String,
    seitenIndex As Integer,
    basisStart As Integer,
    grundSprache As String,
    Optional satzBasisIndex As Integer = 0
) As List(Of SprechAbschnitt)

        Dim abschnitte As List(Of SprechAbschnitt) =
        ErzeugeSprechAbschnitte(text, seitenIndex, basisStart)

        For Each abschnitt As SprechAbschnitt In abschnitte

            ' satzBasisIndex turns page-local sentence numbers into indices of the shared
            ' satzSprachen list. An index outside that list gets grundSprache.
            abschnitt.SatzIndex += satzBasisIndex

            If abschnitt.SatzIndex >= 0 AndAlso
               abschnitt.SatzIndex < satzSprachen.Count Then
                abschnitt.Sprache = satzSprachen(abschnitt.SatzIndex)
            Else
                abschnitt.Sprache = grundSprache
            End If

        Next

        Return abschnitte

    End Function

    ''' <summary>
    ''' The Try covers most of the setup, and the empty Catch hides any error. A failing step
    ''' therefore skips everything after it inside the Try, but the font block at the end still
    ''' runs.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'demo
        rtbOCR.HideSelection = False
        InitialisiereDemo()
        LadeDemoDaten()


        Me.Text = "LISA6.0 "

        ' 🔤 Liste der verfügbaren Schriftarten laden
        LadeSchriftarten()
        ' The font is applied here with the current size and again at the end, using the clamped
        ' slider value.
        If Not String.IsNullOrWhiteSpace(My.Settings.myFontName) Then
            rtbOCR.Font = New Font(My.Settings.myFontName, rtbOCR.Font.Size)
        End If
        rtbOCR.ForeColor = My.Settings.myFontForeColor
        rtbOCR.BackColor = My.Settings.myFontBackColor
        cbSatzzeichen.Checked = My.Settings.mySatzzeichen
        cbTranslate.Checked = My.Settings.TranslateChecked

        ' Eigene Zeichnung erlauben
        lbFonts.DrawMode = DrawMode.OwnerDrawFixed

        ' Optional: Farben anpassen
        lbFonts.BackColor = Color.Black
        lbFonts.ForeColor = Color.White

        AktualisiereTPanel1()

        Try

            If Not Directory.Exists("C:\LISA6\Scans") Then
                Directory.CreateDirectory("C:\LISA6\Scans")
            End If

            If Not Directory.Exists(archivPfad) Then
                Directory.CreateDirectory(archivPfad)
            End If

            LadeStimmen()

            'Die Startlautstärke kann höchstens 20 sein.
            tbVolume.SetRange(0, 20)

            ' The saved volume is integer-divided by 5 and clamped to 0–20. For example, 100 gives
            ' 20 and 57 gives 11. Speed is clamped to −10..10, and font size to 6..120.
            tbVolume.Value = Math.Max(tbVolume.Minimum, Math.Min(tbVolume.Maximum, My.Settings.myVolume \ 5))
            tbSpeed.SetRange(-10, 10)
            tbSpeed.Value = Math.Max(tbSpeed.Minimum, Math.Min(tbSpeed.Maximum, My.Settings.mySpeed))

            ' 🔤 Schriftgröße festlegen auf 6-120
            tbFontSize.Minimum = 6
            tbFontSize.Maximum = 120
            tbFontSize.Value = Math.Max(tbFontSize.Minimum, Math.Min(tbFontSize.Maximum, My.Settings.myFontSize))


            LadeLokaleEinstellungen()
            ApplySystemLanguageLabels()
            rtbOCR.WordWrap = True
            Me.KeyPreview = True

            ' SendKeys toggles NumLock so that it ends up on.
            If Not Control.IsKeyLocked(Keys.NumLock) Then
                SendKeys.SendWait("{NUMLOCK}")
            End If

            lblCulture.ForeColor = Color.Green
            cbADF.Checked = My.Settings.myADF
            rbScanner.Checked = My.Settings.myScannerSelected
            rbCamera.Checked = Not My.Settings.myScannerSelected

            AktualisiereADFVerfuegbarkeit()
            ' scan spulen

            tmrSpulen.Interval = 300
            ' The timers only get their intervals here and stay stopped until started elsewhere.
            tmrSpulen.Stop()
            tmrSeitenSpulen.Interval = 500
            tmrSeitenSpulen.Stop()

            pbPreview.SizeMode = PictureBoxSizeMode.Zoom
            lbMode.Text = Systemtexte.STATUS_READY
            AktualisiereSprachParameter()

            SageSystemMeldung(GetLisaBegruessung(), False)
            AktualisiereInternetStatus()

        Catch

        End Try

        If Not String.IsNullOrWhiteSpace(My.Settings.myFontName) Then
            rtbOCR.Font = New Font(My.Settings.myFontName, CSng(tbFontSize.Value))

            lbFonts.SelectedItem = My.Settings.myFontName
        End If
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Sleep blocks the UI thread for two seconds before the modal registration dialog opens.
        If Not LizenzIstGueltig() Then
            System.Threading.Thread.Sleep(2000)

            Using reg As New Register()
                reg.StartPosition = FormStartPosition.CenterParent
                reg.ShowDialog(Me)
            End Using
        End If
        'Demo

        If Not LizenzIstGueltig() AndAlso PruefeDemoZeit() Then
            SageDemoStatusBeimStart()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing in reading mode, while scanning, or when no voices are loaded. With no
    ''' selection, stepping starts from index 0.
    ''' </summary>
    Private Sub AendereManuelleStimme(richtung As Integer)

        If aktuellerModus = ProgrammModus.Vorlesemodus Then Exit Sub
        If isScanning Then Exit Sub
        If cbVoices.Items.Count = 0 Then Exit Sub

        Dim index As Integer = cbVoices.SelectedIndex
        If index < 0 Then index = 0

        index += richtung

        ' Overshooting either end jumps to the opposite end instead of wrapping by modulo. With 3
        ' voices, index 0 and richtung −1 gives 2, and index 2 and +1 gives 0.
        If index < 0 Then
            index = cbVoices.Items.Count - 1
        End If

        If index >= cbVoices.Items.Count Then
            index = 0
        End If

        cbVoices.SelectedIndex = index

    End Sub

End Class
