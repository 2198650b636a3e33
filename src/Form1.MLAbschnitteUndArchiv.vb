Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Speech.Synthesis
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports LISA6.CamPreview
Imports LISA6.LISA6
Imports LISA6.My

Partial Public Class Form1

    Private Sub lbFonts_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lbFonts.DrawItem
        ' DrawItem can be called with index -1, for example for an empty list that has focus.
        If e.Index < 0 Then Return

        e.DrawBackground()
        Dim fontName = lbFonts.Items(e.Index).ToString()

        ' Erzeuge ein temporäres Font-Objekt für dieses Item
        Using fnt As New Font(fontName, lbFonts.Font.Size)
            ' Each item is drawn in its own font at the list's size, and the temporary font is
            ' disposed after drawing. The text is always white, whatever the selection state.
            TextRenderer.DrawText(
            e.Graphics, fontName, fnt, e.Bounds,
            Color.White,
            TextFormatFlags.Left Or TextFormatFlags.VerticalCenter
        )
        End Using

        e.DrawFocusRectangle()
    End Sub

    ' Falls SelectedIndexChanged verwendet wird:
    Private Sub lbFonts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbFonts.SelectedIndexChanged
        If lbFonts.SelectedItem Is Nothing Then Return

        Dim selectedFont As String = lbFonts.SelectedItem.ToString()

        ' Neues Font erzeugen
        Dim font As New Font(selectedFont, tbFontSize.Value, FontStyle.Regular)

        ' 1. Aktuelle Selektion merken
        Dim start = rtbOCR.SelectionStart
        Dim laenge = rtbOCR.SelectionLength

        ' 2. Font setzen (auf ganze Zeile, keine explizite Selektion nötig, wenn gewünscht)
        rtbOCR.SelectAll()
        ' SelectAll applies the font to the whole text. The saved selection is restored afterwards
        ' so the caret does not move.
        rtbOCR.SelectionFont = font

        ' Selektion und Cursor wiederherstellen
        rtbOCR.Select(start, laenge)

        My.Settings.myFontName = selectedFont
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' Füllt Leerstellen (dargestellt durch "--") einer Sprachenliste auf.
    ''' Leerstellen werden aufgefüllt, wenn vor und nach der Leerstelle dieselbe Sprache steht.
    ''' Andernfalls wird die Grundsprache verwendet.
    ''' </summary>
    Private Function FuellenMLLeerstellen(sprachen As List(Of String), grundSprache As String) As List(Of String)
        Dim ergebnis As New List(Of String)(sprachen)

        For i = 0 To ergebnis.Count - 1
            ' Gaps are filled left to right on the copy, so a gap already filled counts as the
            ' left neighbour of the next one. Example with base DE: EN -- -- EN gives EN EN EN EN,
            ' while EN -- -- FR gives DE for both gaps. A leading or trailing gap has an empty
            ' neighbour and gets DE.
            If ergebnis(i) = "--" Then
                ' Suche nach der ersten Sprache links und rechts
                Dim sprachLinks As String = ""
                Dim sprachRechts As String = ""

                ' Linke Nachbarsprache finden (erste Nicht-"--" links)
                For k = i - 1 To 0 Step -1
                    If ergebnis(k) <> "--" Then
                        sprachLinks = ergebnis(k)
                        Exit For
                    End If
                Next

                ' Rechte Nachbarsprache finden (erste Nicht-"--" rechts)
                For k = i + 1 To ergebnis.Count - 1
                    If ergebnis(k) <> "--" Then
                        sprachRechts = ergebnis(k)
                        Exit For
                    End If
                Next

                ' Mitte füllen, wenn links und rechts gleich
                If sprachLinks <> "" AndAlso sprachLinks = sprachRechts Then
                    ergebnis(i) = sprachLinks
                Else
                    ergebnis(i) = grundSprache
                End If
            End If
        Next

        Return ergebnis

    End Function

    ''' <summary>
    ''' Glättet kleine Sprachinseln in einer Sprachenliste.
    ''' Eine Sprachinsel (Folge von Nicht-Grundsprache-Wörtern) wird durch die Grundsprache ersetzt,
    ''' wenn die Anzahl kleiner als 3 ist.
    ''' </summary>
    Private Function GlaetteMLSprachinseln(sprachen As List(Of String), grundSprache As String) As List(Of String)
        Dim ergebnis As New List(Of String)(sprachen)

        Dim i As Integer = 0
        ' Example with base DE: DE EN EN DE becomes DE DE DE DE, while DE EN EN EN DE stays. Any
        ' run not in the base language counts, including leftover "--" entries.
        While i < ergebnis.Count
            Dim aktuelleSprache = ergebnis(i)
            Dim j As Integer = i
            ' Ende der Sprachinsel finden
            While j + 1 < ergebnis.Count AndAlso ergebnis(j + 1) = aktuelleSprache
                j += 1
            End While
            Dim laenge As Integer = j - i + 1

            ' Wenn Sprache nicht Grundsprache und Insel < 3, ersetzen
            If aktuelleSprache <> grundSprache AndAlso laenge < 3 Then
                For k = i To j
                    ergebnis(k) = grundSprache
                Next
            End If
            i = j + 1
        End While

        Return ergebnis
    End Function

    ''' <summary>
    ''' Korrigiert Sprachinseln am Anfang einer Äußerung.
    ''' Entfernt die Grundsprache am Satzanfang bei typischen Einleitungswörtern.
    ''' </summary>
    Private Function KorrigiereMLInselStart(woerter() As String, sprachen As List(Of String), grundSprache As String) As List(Of String)
        Dim ergebnis As New List(Of String)(sprachen)

        Dim einleitungsWoerter As String() = {
        "ein", "eine", "einer", "einen", "einem",
        "teilnehmer", "teilnehmerin", "besucher", "gruppe",
        "sagt", "sagte", "erklärt", "erklaert",
        "antwortet", "antwortete", "spricht", "sprach",
        "mit", "den", "worten", "von", "ihnen",
        "englischer", "englische", "französischer", "französische",
        "spanischer", "spanische", "italienischer", "italienische",
        "türkischer", "türkische", "niederländischer", "niederländische"
    }

        Dim i As Integer = 0
        While i < ergebnis.Count
            Dim aktuelleSprache = ergebnis(i)
            Dim j = i

            ' Ende dieser Sprachinsel suchen
            While j + 1 < ergebnis.Count AndAlso ergebnis(j + 1) = aktuelleSprache
                j += 1
            End While

            If aktuelleSprache <> grundSprache Then
                Dim k As Integer = i
                While k <= j
                    ' woerter is indexed with the positions of sprachen, so it must be at least as
                    ' long. Only the leading introductory words of a non-base run are reset, and
                    ' the first other word stops the scan for that run. Example with base DE:
                    ' "sagte Hello world" all tagged EN turns "sagte" into DE.
                    Dim wort = woerter(k).ToLower()
                    If Not einleitungsWoerter.Contains(wort) Then
                        Exit While
                    End If
                    ergebnis(k) = grundSprache
                    k += 1
                End While
            End If

            i = j + 1
        End While

        Return ergebnis
    End Function

    ''' <summary>
    ''' Korrigiert Sprachen entlang innerer Wörter zwischen Anführungszeichen.
    ''' Falls ein Wort innerhalb eines Zitats zwischen zwei Anführungszeichen liegt, wird es
    ''' nicht auf die Grundsprache gesetzt, auch wenn es so erkannt wurde.
    ''' </summary>
    Private Function KorrigiereMLAnfuehrungsGrenzen(satz As String, sprachen As List(Of String), grundSprache As String) As List(Of String)

        Dim ergebnis As New List(Of String)(sprachen)
        Dim matchesColl As System.Text.RegularExpressions.MatchCollection

        matchesColl = Regex.Matches(satz, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b")

        If matchesColl.Count = 0 Then Return ergebnis

        ' Finde alle Positionen von Anführungszeichen im Satz
        Dim anfuehrungszeichenPositionen As New List(Of Integer)

        For i As Integer = 0 To satz.Length - 1
            Dim c As Char = satz(i)
            ' Counts „ (U+201E), “ (U+201C), ” (U+201D) and the ASCII double quote.
            If AscW(c) = &H201E OrElse AscW(c) = &H201C OrElse AscW(c) = &H201D OrElse AscW(c) = &H22 Then
                anfuehrungszeichenPositionen.Add(i)
            End If
        Next

        ' Wenn weniger als 2 Anführungszeichen, kein Zitat vorhanden
        If anfuehrungszeichenPositionen.Count < 2 Then Return ergebnis

        ' Für jedes Zitat (jeweils 2 Anführungszeichen in sequenz)
        For i As Integer = 0 To anfuehrungszeichenPositionen.Count - 2 Step 2
            ' Quotes pair up by order of appearance: first with second, third with fourth. A
            ' trailing odd quote is ignored, and opening and closing marks are not told apart.
            ' Each pair works on the result of the previous pair.
            Dim posStart As Integer = anfuehrungszeichenPositionen(i)
            Dim posEnd As Integer = anfuehrungszeichenPositionen(i + 1)

            ' Gehe alle Wörter im Ergebnis durch und prüfe, ob sie innerhalb des Zitats liegen
            Dim j As Integer = 0
            While j < ergebnis.Count
                If ergebnis(j) = grundSprache Then
                    j += 1 ' Grundsprache-Wörter prüfen wir vorher nicht
                Else
                    ' Block ermitteln
                    Dim sprache As String = ergebnis(j)
                    Dim startIndex As Integer = j
                    While j + 1 < ergebnis.Count AndAlso ergebnis(j + 1) = sprache
                        j += 1
                    End While

                    Dim endIndex As Integer = j

                    ' Prüfe, ob ein Wort aus diesem Block innerhalb des Zitats liegt
                    Dim istImZitat = False

                    For k As Integer = startIndex To endIndex
                        ' The same index k is used for matchesColl and ergebnis, so sprachen must
                        ' hold one entry per match of this word pattern, in order.
                        If matchesColl(k).Index > posStart AndAlso matchesColl(k).Index < posEnd Then
                            istImZitat = True
                            Exit For
                        End If
                    Next

                    If istImZitat Then
                        ' Wörter des Blocks außerhalb des Zitats auf die Grundsprache setzen:
                        For k As Integer = startIndex To endIndex
                            ' Only blocks that reach into the quote are trimmed. Example with base
                            ' DE: tags DE EN EN EN with the quote around the last two words; the
                            ' first EN word lies before the opening mark and becomes DE.
                            If matchesColl(k).Index < posStart OrElse matchesColl(k).Index > posEnd Then
                                ergebnis(k) = grundSprache
                            End If
                        Next
                    End If

                    j += 1
                End If
            End While
        Next

        Return ergebnis

    End Function

    ''' <summary>
    ''' Korrigiert Sprachen am Ende eines Zitats.
    ''' Ein innerer Teilsatz zwischen Anführungszeichen wird vollständig auf die Sprache gesetzt,
    ''' die für den Text zwischen den Anführungszeichen erkannt wird.
    ''' </summary>
    Private Function KorrigiereMLZitatEnde(satz As String, sprachen As List(Of String), grundSprache As String) As List(Of String)

        Dim ergebnis As New List(Of String)(sprachen)

        ' Ermittele alle Wörter mit Positionen
        Dim wortMatches = Regex.Matches(satz, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b")
        If wortMatches.Count = 0 Then Return ergebnis

        ' Finde alle Positionen von Anführungszeichen im Satz
        Dim quotePositions As New List(Of Integer)
        For i = 0 To satz.Length - 1
            Dim c = satz(i)
            If AscW(c) = &H201E OrElse AscW(c) = &H201C OrElse AscW(c) = &H201D OrElse AscW(c) = &H22 Then
                quotePositions.Add(i)
            End If
        Next

        ' Paare von Anführungszeichen sind Öffnung und Schließung
        If quotePositions.Count < 2 Then Return ergebnis

        For i As Integer = 0 To quotePositions.Count - 2 Step 2
            Dim openPos = quotePositions(i)
            Dim closePos = quotePositions(i + 1)

            ' Text nur aus den Wörtern innerhalb der Anführungszeichen
            If closePos <= openPos + 1 Then Continue For ' Kein Inhalt zwischen den Anführungszeichen
            Dim innerText = satz.Substring(openPos + 1, closePos - openPos - 1).Trim()
            If innerText = "" Then Continue For

            Dim zitatSprache As String = BestimmeMLSprache(innerText)
            ' An empty result means no language was found, and the quoted words keep their earlier
            ' tags.
            If zitatSprache = "" Then Continue For ' keine Erkennung möglich

            ' Alle Wörter im Ergebnis, deren Index zwischen Öffnung und Schließung liegen, auf diese Sprache setzen
            For j = 0 To wortMatches.Count - 1
                Dim pos = wortMatches(j).Index
                ' A word counts as quoted only if it starts strictly between the two marks. The
                ' detected language then overrides every earlier correction for it.
                If pos > openPos AndAlso pos < closePos Then
                    ergebnis(j) = zitatSprache
                End If
            Next
        Next

        Return ergebnis

    End Function

    ''' <summary>
    ''' Erzeugt zusammenhängende Sprechabschnitte (innerhalb eines Satzes) mit unterschiedlicher Sprache.
    ''' </summary>
    Private Function ErzeugeMLAbschnitte(satz As String, grundSprache As String) As List(Of MLAbschnitt)

        ' Each section joins its words with single spaces, so punctuation and quote marks between
        ' words are not part of Text. StartPosition is the index of the section's first word in
        ' satz. Example: "Er sagte „Hello world“ laut." tagged DE DE EN EN DE gives "Er sagte" at
        ' 0, "Hello world" at 10 and "laut" at 23.
        Dim ergebnis As New List(Of MLAbschnitt)

        ' Wörter und Positionen ermitteln
        Dim matches = Regex.Matches(satz, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b")
        Dim woerter = matches.Cast(Of Match)().Select(Function(m) m.Value).ToArray()

        ' Sprachen erkennen und Korrekturen durchführen
        Dim sprachen = ErmittleMLWortSprachen(satz)
        ' Gaps are filled before smoothing so that "EN -- EN" becomes a run of three EN and
        ' survives GlaetteMLSprachinseln. Smoothing first would drop both EN words to the base
        ' language. The two quote corrections run after smoothing, so a short quoted island they
        ' assign is not smoothed away again.
        sprachen = FuellenMLLeerstellen(sprachen, grundSprache)
        sprachen = GlaetteMLSprachinseln(sprachen, grundSprache)
        sprachen = KorrigiereMLAnfuehrungsGrenzen(satz, sprachen, grundSprache)
        sprachen = KorrigiereMLZitatEnde(satz, sprachen, grundSprache)

        ' A sentence without words gives an empty list. Below this, sprachen must hold at least
        ' one entry per word match.
        If woerter.Length = 0 Then Return ergebnis

        ' Abschnitte zusammenfassen
        Dim aktuelleSprache As String = sprachen(0)
        Dim akkumulierteWoerter As New List(Of String)
        Dim startPos As Integer = matches(0).Index

        For i As Integer = 0 To woerter.Length - 1
            If sprachen(i) = aktuelleSprache Then
                ' Sprache bleibt gleich, Wort zur Akkumulation hinzufügen
                akkumulierteWoerter.Add(woerter(i))
            Else
                ' Sprachwechsel erkannt, bisherigen Abschnitt abschließen
                ergebnis.Add(New MLAbschnitt With {
                .Text = String.Join(" ", akkumulierteWoerter),
                .Sprache = aktuelleSprache,
                .StartPosition = startPos
            })
                ' Neuer Abschnitt beginnt
                aktuelleSprache = sprachen(i)
                akkumulierteWoerter.Clear()
                akkumulierteWoerter.Add(woerter(i))
                startPos = matches(i).Index
            End If
        Next

        ' Letzten Abschnitt hinzufügen
        If akkumulierteWoerter.Count > 0 Then
            ergebnis.Add(New MLAbschnitt With {
            .Text = String.Join(" ", akkumulierteWoerter),
            .Sprache = aktuelleSprache,
            .StartPosition = startPos
        })
        End If

        Return ergebnis

    End Function

    ''' <summary>
    ''' Startet den nächsten Abschnitt aus der Abschnittsqueue, setzt die Sprachstimme nach Abschnittssprache
    ''' und startet die Sprachausgabe.
    ''' </summary>
    Private Sub StarteNaechstenMLAbschnitt()
        ' An empty queue ends the multi-language reading of the sentence.
        If mlSprechQueue.Count = 0 Then
            mlAktiv = False
            Exit Sub
        End If

        Dim abschnitt = mlSprechQueue.Dequeue()
        mlAktuellerAbschnittStart = abschnitt.StartPosition

        ' Identifiziere Wortindex im Satz nach Startposition des Abschnitts
        Dim woerterMatches = Regex.Matches(saetze(aktuellerSatzIndex), "\b[\p{L}ÄÖÜäöüß']+\b")
        ' Stays 0 when no word starts at or after the section start.
        mlNaechsterWortIndex = 0
        For i = 0 To woerterMatches.Count - 1
            If woerterMatches(i).Index >= mlAktuellerAbschnittStart Then
                mlNaechsterWortIndex = i
                Exit For
            End If
        Next

        ' The voice is chosen before SpeakAsync so that it applies to this section's prompt.
        WaehleStimmeNachCulture(abschnitt.Sprache)
        aktuellerDokumentPrompt = synthesizer.SpeakAsync(BereiteTextFuerAusgabeVor(abschnitt.Text))

    End Sub

    Private Sub pbPreview_DoubleClick(sender As Object, e As EventArgs) Handles pbPreview.DoubleClick

        If pbPreview.Image Is Nothing Then Exit Sub

        ' Neues Fenster
        Dim previewWin As New Form

        With previewWin
            .Text = Systemtexte.WINDOW_PREVIEW_TITLE
            .WindowState = FormWindowState.Maximized
            .BackColor = Color.Black
            ' KeyPreview routes key presses to the form's KeyDown handler below, whichever control
            ' has focus.
            .KeyPreview = True

            ' Bild groß anzeigen (kopieren, damit das Original nicht angefasst wird)
            Dim pic As New PictureBox
            With pic
                .Dock = DockStyle.Fill
                .SizeMode = PictureBoxSizeMode.Zoom
                ' The preview shows a copy, so disposing it after the dialog closes leaves
                ' pbPreview.Image intact.
                .Image = New Bitmap(pbPreview.Image)
            End With

            ' schließen auf click irgendwo
            AddHandler pic.DoubleClick,
                Sub(s2 As Object, e2 As EventArgs)
                    CType(CType(s2, PictureBox).Parent, Form).Close()
                End Sub

            AddHandler previewWin.KeyDown,
                Sub(s2 As Object, e2 As KeyEventArgs)
                    ' Arrow keys keep navigating the main form's text while the preview is open.
                    Select Case e2.KeyCode
                        Case Keys.Right
                            ' Erkennung von langem Druck
                            tasteRechtsGedrueckt = True
                            AktiviereNeueAktion()
                            SpringeZuSatz(1, 1)
                            Beep(ton_aktion_start, 50, lautstaerke_navigations_ton)
                        Case Keys.Left
                            tasteLinksGedrueckt = True
                            AktiviereNeueAktion()
                            SpringeZuSatz(-1, 1)
                            Beep(ton_aktion_start, 50, lautstaerke_navigations_ton)

                        Case Keys.Up
                            tasteHochGedrueckt = True
                            AktiviereNeueAktion()
                            TasteHoch(1)

                        Case Keys.Down
                            tasteRunterGedrueckt = True
                            AktiviereNeueAktion()
                            TasteRunter(1)
                    End Select

                End Sub

            ' Felder zusammenbauen und anzeigen
            .Controls.Add(pic)

            ' ShowDialog blocks until the window closes, so the copied image is disposed only
            ' afterwards.
            .ShowDialog()

            ' Ressource bereinigen
            pic.Image.Dispose()
            .Dispose()

        End With

    End Sub

    ' Tastenzustand im Vorschaufenster (Erkennung von langem Druck)
    Private tasteRechtsGedrueckt As Boolean = False
    Private tasteLinksGedrueckt As Boolean = False
    Private tasteHochGedrueckt As Boolean = False
    Private tasteRunterGedrueckt As Boolean = False

    ' Tonhöhe in Hz und Lautstärke in Prozent des Navigationstons
    Private Const ton_aktion_start As Integer = 880
    Private Const lautstaerke_navigations_ton As Integer = 50

    ''' <summary>
    ''' Beendet, was gerade gesprochen wird, bevor eine neue Aktion beginnt.
    ''' </summary>
    Private Sub AktiviereNeueAktion()
        synthesizer.SpeakAsyncCancelAll()
    End Sub

    ''' <summary>
    ''' Springt richtung * anzahl Sätze weiter, innerhalb des Textes, und liest ab dort.
    ''' </summary>
    Private Sub SpringeZuSatz(richtung As Integer, anzahl As Integer)
        If saetze.Length = 0 Then Exit Sub
        aktuellerSatzIndex = Math.Max(0, Math.Min(saetze.Length - 1, aktuellerSatzIndex + richtung * anzahl))
        UpdateSatzStartInRTB()
        wortIndexImSatz = 0
        StarteLesen()
    End Sub

    ''' <summary>
    ''' Geht anzahl Seiten zurück (negativ: vor) und liest ab dem Anfang dieser Seite.
    ''' </summary>
    Private Sub TasteHoch(anzahl As Integer)
        If seitenStartSaetze.Count = 0 OrElse saetze.Length = 0 Then Exit Sub
        Dim seite As Integer = Math.Max(0, Math.Min(seitenStartSaetze.Count - 1, ErmittleAktuelleSeite() - anzahl))
        aktuellerSatzIndex = seitenStartSaetze(seite)
        UpdateSatzStartInRTB()
        ZeigeSeitenanfangOben()
        wortIndexImSatz = 0
        StarteLesen()
    End Sub

    Private Sub TasteRunter(anzahl As Integer)
        TasteHoch(-anzahl)
    End Sub

    ''' <summary>
    ''' Spielt einen Ton: frequenz in Hz, dauer in ms, lautstaerke in Prozent. Fehler bleiben still.
    ''' </summary>
    Private Sub Beep(frequenz As Integer, dauer As Integer, lautstaerke As Integer)
        Try
            Const abtastrate As Integer = 22050
            Dim anzahl As Integer = abtastrate * dauer \ 1000
            Using ms As New MemoryStream(), w As New BinaryWriter(ms)
                w.Write(System.Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + anzahl * 2)
                w.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16)
                w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(abtastrate) : w.Write(abtastrate * 2)
                w.Write(CShort(2)) : w.Write(CShort(16))
                w.Write(System.Text.Encoding.ASCII.GetBytes("data")) : w.Write(anzahl * 2)
                For i As Integer = 0 To anzahl - 1
                    w.Write(CShort(Math.Sin(2 * Math.PI * frequenz * i / abtastrate) * 32767 * lautstaerke / 100))
                Next
                ' A stream of its own that stays open: Mono reads it only after Play has returned.
                My.Computer.Audio.Play(New MemoryStream(ms.ToArray()), AudioPlayMode.Background)
            End Using
        Catch
        End Try
    End Sub

    Private Sub MerkeUebersetzungsAuftrag(seitenIndex As Integer, sprache As String, text As String)

        Dim uiSprache = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
        Dim sprachKuerzel = sprache.ToUpper()

        ' Both are compared as uppercase two-letter codes. Text in the interface language needs no
        ' translation.
        If sprachKuerzel = uiSprache Then Exit Sub

        If cbTranslate.Checked Then
            ' With translation switched on, the answer for this language is recorded as yes and
            ' nothing is queued.
            uebersetzungsEntscheidungen(sprachKuerzel) = True
            Exit Sub
        End If

        ' Each language is asked about at most once: not after a decision exists, and not while a
        ' job for it is queued.
        If uebersetzungsEntscheidungen.ContainsKey(sprachKuerzel) Then Exit Sub
        If uebersetzungsWarteschlange.Any(Function(a) a.Sprache = sprachKuerzel) Then Exit Sub
        uebersetzungsWarteschlange.Enqueue(New UebersetzungsAuftrag() With {
        .SeitenIndex = seitenIndex,
        .Sprache = sprachKuerzel,
        .Text = text})

        If Not uebersetzungsWarteschlangeAktiv Then VerarbeiteUebersetzungsWarteschlange()

    End Sub

    Private Sub BrichOffeneUebersetzungsAktionAb()

        uebersetzungsVorgangsNummer += 1
        uebersetzungsWarteschlange.Clear()

        If uebersetzungsAuswahlAktiv Then
            synthesizer.SpeakAsyncCancelAll()
            systemMeldungAktiv = False
            uebersetzungsAuswahlAktiv = False
            ' The field is cleared before the task completes, so code resumed by
            ' TrySetResult(False) finds no pending selection. TrySetResult does not throw if the
            ' task was already completed.
            Dim offenerTcs = uebersetzungsAuswahlTcs
            uebersetzungsAuswahlTcs = Nothing
            If offenerTcs IsNot Nothing Then offenerTcs.TrySetResult(False)
        End If

    End Sub

    Private Sub ZeigeSeitenanfangOben()

        ' Out-of-range start positions, including an empty box, leave the view unchanged.
        If satzStartInRTB < 0 OrElse satzStartInRTB >= rtbOCR.TextLength Then Return

        endScrollAktiv = False
        rtbOCR.Select(satzStartInRTB, 0)
        ' ScrollToCaret only brings the sentence into view; EM_LINESCROLL below then moves it to
        ' the top.
        rtbOCR.ScrollToCaret()

        Dim punkteSatz As Point = rtbOCR.GetPositionFromCharIndex(satzStartInRTB)
        ' Converts the sentence's pixel offset into whole lines of rtbOCR.Font height. The inner
        ' Max prevents division by zero, and the outer one keeps sentences above the view from
        ' scrolling backwards. Example: Y 160 with height 16 scrolls 10 lines, so the sentence
        ' starts on the top line.
        Dim zeileOben As Integer = Math.Max(0, punkteSatz.Y \ Math.Max(1, rtbOCR.Font.Height))

        If zeileOben > 0 Then
            SendMessage(rtbOCR.Handle, EM_LINESCROLL, IntPtr.Zero, New IntPtr(zeileOben))
        End If

    End Sub

    Private Sub tbVolume_ValueChanged(sender As Object, e As EventArgs) Handles tbVolume.ValueChanged

        ' Slider steps are stored and announced as percent in steps of 5, so slider value 7 means
        ' 35.
        My.Settings.myVolume = tbVolume.Value * 5
        My.Settings.Save()

        AktualisiereSprachParameter()

        ' The value is announced only in manual mode 1 and only while the slider has focus.
        If manuellerBedienIndex = 1 _
            AndAlso tbVolume.Focused Then

            ' A repeat within 15 seconds gets the short form with just the number. The timestamp
            ' is shared with the speed slider.
            Dim kurzBefehl As Boolean = (Date.Now - letzteManuelleWertAnsage).TotalSeconds <= 15
            letzteManuelleWertAnsage = Date.Now

            If kurzBefehl Then
                SageSystemMeldung(Systemtexte.MSG_PERCENT_ONLY.Replace("{value}", (tbVolume.Value * 5).ToString()), False)
            Else
                SageSystemMeldung(Systemtexte.MSG_VOLUME_PERCENT.Replace("{value}", (tbVolume.Value * 5).ToString()), False)
            End If

        End If

    End Sub

    Private Sub tbSpeed_ValueChanged(sender As Object, e As EventArgs) Handles tbSpeed.ValueChanged

        My.Settings.mySpeed = tbSpeed.Value
        My.Settings.Save()

        AktualisiereSprachParameter()

        ' Same rules as the volume slider, but for manual mode 2. The speed value is stored and
        ' spoken unscaled.
        If manuellerBedienIndex = 2 _
            AndAlso tbSpeed.Focused Then

            Dim kurzBefehl As Boolean = (Date.Now - letzteManuelleWertAnsage).TotalSeconds <= 15
            letzteManuelleWertAnsage = Date.Now

            If kurzBefehl Then
                SageSystemMeldung(tbSpeed.Value.ToString(), False)
            Else
                SageSystemMeldung(Systemtexte.MSG_SPEED_VALUE.Replace("{value}", tbSpeed.Value.ToString()), False)
            End If

        End If

    End Sub

    Private Sub cbSatzzeichen_CheckedChanged(sender As Object, e As EventArgs) Handles cbSatzzeichen.CheckedChanged
        My.Settings.mySatzzeichen = cbSatzzeichen.Checked
        My.Settings.Save()
    End Sub

    Private Sub rbScanner_CheckedChanged(sender As Object, e As EventArgs) Handles rbScanner.CheckedChanged

        My.Settings.myScannerSelected = rbScanner.Checked
        My.Settings.Save()
        AktualisiereADFVerfuegbarkeit()

        ' wenn auf Scanner umgeschaltet wird, Preview schliessen:
        If rbScanner.Checked Then
            Dim pics = Application.OpenForms.OfType(Of CamPreview)()
            Dim pic = pics.FirstOrDefault()
            If pic IsNot Nothing Then
                pic.Close()
            End If
        End If

    End Sub

    Private Sub cbTranslate_CheckedChanged(sender As Object, e As EventArgs) Handles cbTranslate.CheckedChanged

        My.Settings.TranslateChecked = cbTranslate.Checked
        My.Settings.Save()

    End Sub

    Private Function NeueWavDatei() As String

        Dim dateiBasis As String = Guid.NewGuid().ToString("N")
        Return Path.Combine(archivPfad, dateiBasis & ".wav")

    End Function

    Private Function ErmittleWavStimme(lang As String) As String

        Dim sprache = lang.ToUpper()

        ' Voice order: the preferred voice for the uppercased code, then the first installed voice
        ' of that language, then the current live voice.
        If BevorzugteStimmen.ContainsKey(sprache) Then
            Return BevorzugteStimmen(sprache)
        End If

        Dim gefundeneStimme = synthesizer.GetInstalledVoices().
            FirstOrDefault(Function(v) v.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper() = sprache)

        If gefundeneStimme IsNot Nothing Then
            Return gefundeneStimme.VoiceInfo.Name
        End If

        Return synthesizer.Voice.Name

    End Function

    Private Sub SpeichereTextAlsWav(Optional wavDatei As String = "")

        ' The check looks at rtbOCR.Text, while the audio is built from saetze.
        If String.IsNullOrWhiteSpace(rtbOCR.Text) Then
            SageSystemMeldung(Systemtexte.MSG_NO_TEXT_TO_SAVE, False)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(wavDatei) Then
            wavDatei = NeueWavDatei()
        End If

        Dim promptBuilder As New PromptBuilder()

        For satzIndex As Integer = 0 To saetze.Length - 1
            ' Sentences split into more than one language section get one voice per section. Other
            ' sentences use their sentence language, or erkannteSpracheKuerzel when satzSprachen
            ' is shorter than saetze.
            If satzIndex < mlSatzAbschnitte.Count AndAlso mlSatzAbschnitte(satzIndex).Count > 1 Then
                For Each abschnitt In mlSatzAbschnitte(satzIndex)
                    Dim wavStimme = ErmittleWavStimme(abschnitt.Sprache)
                    promptBuilder.StartVoice(wavStimme)
                    promptBuilder.AppendText(abschnitt.Text)
                    promptBuilder.EndVoice()
                Next
            Else
                Dim sprache As String = If(satzIndex < satzSprachen.Count, satzSprachen(satzIndex), erkannteSpracheKuerzel)
                Dim wavStimme = ErmittleWavStimme(sprache)
                promptBuilder.StartVoice(wavStimme)
                promptBuilder.AppendText(saetze(satzIndex))
                promptBuilder.EndVoice()
            End If
        Next

        ' A separate synthesizer writes the file, with rate and volume copied from the live one.
        ' Speak blocks until the whole text is written, and disposing the synthesizer closes the
        ' wave file.
        Using waveSynth As New SpeechSynthesizer()
            waveSynth.Rate = synthesizer.Rate
            waveSynth.Volume = synthesizer.Volume
            waveSynth.SetOutputToWaveFile(wavDatei)
            waveSynth.Speak(promptBuilder)
        End Using

    End Sub

    Private Sub SpeichereTextImArchiv()

        If String.IsNullOrWhiteSpace(rtbOCR.Text) Then
            SageSystemMeldung(Systemtexte.MSG_NO_TEXT_TO_SAVE, False)
            Exit Sub
        End If

        ' neuen name fuer archivdatei finden
        Dim dateiBasis As String = Guid.NewGuid().ToString("N")
        Dim txtPfad As String = Path.Combine(archivPfad, dateiBasis & ".txt")

        ' Text in die .txt Datei schreiben (UTF-8, je nach Bedarf anpassen)
        File.WriteAllText(txtPfad, rtbOCR.Text, System.Text.Encoding.UTF8)

        ' lesezeichen in info-datei schreiben
        Dim infoPfad As String = Path.Combine(archivPfad, dateiBasis & ".info")

        ' Three lines, for example Seiten=2, SeitenStartSaetze=0;14 and LesezeichenSatz=3.
        ' AktualisiereArchivLesezeichen writes the same layout.
        File.WriteAllText(infoPfad,
            "Seiten=" & seitenAnzahl & Environment.NewLine &
            "SeitenStartSaetze=" & String.Join(";", seitenStartSaetze) & Environment.NewLine &
            "LesezeichenSatz=" & aktuellerSatzIndex,
            System.Text.Encoding.UTF8)
        ' aktuelle Archivdatei setzen:
        aktuelleArchivDatei = txtPfad
        ' reset ScanOhneSpeichernBestaetigung on save/archive:
        scanOhneSpeichernBestaetigungAktiv = False

        SpeichereTextAlsWav(Path.Combine(archivPfad, dateiBasis & ".wav"))

        SageSystemMeldung(Systemtexte.MSG_TEXT_SAVED, True)

    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode

            ' Pressing Ctrl (reported as ControlKey, left or right) hides an open camera preview;
            ' releasing it shows the preview again in Form1_KeyUp.
            Case Keys.ControlKey
                ' ist strg gedrückt, weil cam preview gestartet werden soll?

                ' offenes cam preview verstecken
                Dim pics = Application.OpenForms.OfType(Of CamPreview)()
                Dim pic = pics.FirstOrDefault()
                If pic IsNot Nothing Then
                    pic.Hide()
                End If

        End Select

    End Sub

    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        Select Case e.KeyCode

            Case Keys.ControlKey
                ' ist strg gedrückt, weil cam preview gestartet werden soll?
                If rbCamera.Checked Then
                    ' welche cam preview ist bereits offen?
                    ' offenes cam preview anzeigen
                    Dim pics = Application.OpenForms.OfType(Of CamPreview)()
                    Dim pic = pics.FirstOrDefault()
                    ' A preview is created on release only if the camera source is selected. Later
                    ' releases reuse the open window.
                    If pic Is Nothing Then
                        pic = New CamPreview
                        ' Owner setzen, um eventuelle Taskleistensprünge vom Preview zu vermeiden
                        pic.Show(Me)
                    Else
                        pic.Show()
                    End If
                    pic.BringToFront()
                    pic.Activate()
                    pic.Focus()
                End If

        End Select

    End Sub

    Private Sub LoescheAktuelleSeite()

        If seitenAnzahl <= 0 OrElse seitenStartSaetze.Count = 0 Then Exit Sub

        Dim aktuelleSeite As Integer = ErmittleAktuelleSeite()
        Dim startSatz = seitenStartSaetze(aktuelleSeite)
        ' A page covers the sentences from its start up to the next page's start; the last page
        ' ends at saetze.Length.
        Dim endSatz = If(aktuelleSeite < seitenStartSaetze.Count - 1,
                     seitenStartSaetze(aktuelleSeite + 1),
                     saetze.Length)

        ' Satz-Array bereinigen
        Dim neueSaetzeList = New List(Of String)(saetze)
        ' saetze, satzSprachen and mlSatzAbschnitte are parallel by sentence index and must lose
        ' the same range.
        neueSaetzeList.RemoveRange(startSatz, endSatz - startSatz)
        saetze = neueSaetzeList.ToArray()
        satzSprachen.RemoveRange(startSatz, endSatz - startSatz)
        mlSatzAbschnitte.RemoveRange(startSatz, endSatz - startSatz)

        ' Seiten-Array bereinigen
        seitenStartSaetze.RemoveAt(aktuelleSeite)
        ' Later page starts shift down by the number of removed sentences. Example: starts 0;10;25
        ' with 40 sentences; deleting page 1 removes sentences 10 to 24 and leaves 0;10.
        For i As Integer = aktuelleSeite To seitenStartSaetze.Count - 1
            seitenStartSaetze(i) -= (endSatz - startSatz)
        Next
        seitenAnzahl -= 1

        ' Falls es keine Seiten mehr gibt
        If seitenAnzahl = 0 Then
            rtbOCR.Clear()
            seitenStartSaetze.Clear()
            satzSprachen.Clear()
            mlSatzAbschnitte.Clear()
            ResetNavigationsMarken()

            AktualisiereSeitenAnzeige()

            Exit Sub
        End If

        ' RTB aktualisieren: Seiten mit Leerzeile zwischen Seiten einfügen
        Dim rtbTemp As New System.Text.StringBuilder
        ' Pages are separated by a blank line and sentences by one space, so RTB offsets change
        ' after the rebuild.
        For i As Integer = 0 To seitenAnzahl - 1
            If i > 0 Then
                rtbTemp.Append(Environment.NewLine)
                rtbTemp.Append(Environment.NewLine)
            End If
            Dim seitenStartSatz = seitenStartSaetze(i)
            Dim seitenEndSatz = If(i < seitenAnzahl - 1,
                               seitenStartSaetze(i + 1),
                               saetze.Length)
            rtbTemp.Append(String.Join(" ", saetze.Skip(seitenStartSatz).Take(seitenEndSatz - seitenStartSatz)))
        Next
        rtbOCR.Text = rtbTemp.ToString()

        ' Abschnitte im RTB aktualisieren:
        ' geloescheten abschnitt aus liste entfernen:
        sprechAbschnitte =
            sprechAbschnitte.Where(Function(a) a.SeitenIndex <> aktuelleSeite).OrderBy(Function(a) a.StartPosition).ToList()
        ' danach abschnitte nachfolgender seiten aktualisieren
        For Each abschnitt In sprechAbschnitte
            If abschnitt.SeitenIndex > aktuelleSeite Then abschnitt.SeitenIndex -= 1
        Next
        Dim suchStart = 0
        For Each abschnitt In sprechAbschnitte
            ' Sections are searched in order from the end of the previous match, so repeated texts
            ' map to successive occurrences. A section that is not found keeps its old
            ' StartPosition.
            Dim idx = rtbOCR.Text.IndexOf(abschnitt.Text, suchStart, StringComparison.Ordinal)
            If idx >= 0 Then
                abschnitt.StartPosition = idx ' Neue RTB-Position speichern
                suchStart = idx + abschnitt.Laenge ' Nächster Start beginnt nach diesem Abschnitt
            End If
        Next

        ' Neue Seite nach Löschung bestimmen
        Dim neueSeite As Integer = Math.Min(aktuelleSeite, seitenAnzahl - 1)
        ' If the last page was deleted, the previous page becomes the current one.
        aktuellerSatzIndex = seitenStartSaetze(neueSeite)
        wortIndexImSatz = 0

        ' Infos aktualisieren: Seiten, Satzstartposition und Satzanzeige-Index
        UpdateSatzStartInRTB()
        WendeFarbSchemaAn()
        AktualisiereSeitenAnzeige()
        ' update archiv file, if present
        AktualisiereArchivLesezeichen()
        SageSystemMeldung(Systemtexte.MSG_PAGE_DELETED.Replace("{page}", (aktuelleSeite + 1).ToString()), True)

    End Sub

    Private Sub AktualisiereArchivLesezeichen()

        If String.IsNullOrWhiteSpace(aktuelleArchivDatei) Then Exit Sub

        ' Neue Text in die .txt Datei schreiben (UTF-8, je nach Bedarf anpassen)
        File.WriteAllText(aktuelleArchivDatei, rtbOCR.Text, System.Text.Encoding.UTF8)

        ' lesezeichen in info-datei speichern:
        ' Infofile-name aus txt-dateiname erzeugen:
        Dim infoPfad As String = Path.ChangeExtension(aktuelleArchivDatei, ".info")

        ' The info path is the text path with a .info extension, matching the names from
        ' SpeichereTextImArchiv. Both files are overwritten.
        File.WriteAllText(infoPfad,
           "Seiten=" & seitenAnzahl & Environment.NewLine &
           "SeitenStartSaetze=" & String.Join(";", seitenStartSaetze) & Environment.NewLine &
           "LesezeichenSatz=" & aktuellerSatzIndex,
           System.Text.Encoding.UTF8)

    End Sub

End Class
