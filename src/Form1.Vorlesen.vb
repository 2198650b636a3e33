' Reads OCR'd pages aloud and keeps rtbOCR's highlight and the page and word position in step with
' the speech. The document is held as parallel structures: the sentences in saetze, the
' per-sentence languages in satzSprachen and mlSatzAbschnitte, the first sentence of each page in
' seitenStartSaetze, and the spoken segments in sprechAbschnitte, which carry absolute RTB
' positions. StarteLesen speaks one segment. SpeakProgress moves the highlight word by word, and
' SpeakCompleted moves on to the next segment or sentence and calls StarteLesen again, which forms
' the reading loop. Key navigation, the page-rolling timer and scanned pages that are appended or
' replaced all move aktuellerSatzIndex and then call UpdateSatzStartInRTB, which recomputes the
' sentence offset and clears the segment state. System messages use their own prompt, so their
' speech events never drive the document loop.
Imports LISA6.LISA6
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Runs while PageUp or PageDown is held. The high bit of GetAsyncKeyState means the
    ''' key is down at the moment of the tick.
    ''' </summary>
    Private Sub tmrSeitenSpulen_Tick(sender As Object, e As EventArgs) Handles tmrSeitenSpulen.Tick
        ' With no pages or no sentences there is nothing to roll through, so the timer is stopped
        ' here rather than left ticking.
        If seitenStartSaetze.Count = 0 OrElse saetze.Length = 0 Then
            tmrSeitenSpulen.Stop()
            seitenSpulRichtung = 0
            Exit Sub
        End If

        ' Only directions -1 and 1 are checked; any other value leaves taste False and is handled
        ' like a released key.
        Dim taste As Boolean = False
        Select Case seitenSpulRichtung
            ' &H8000S is a Short mask for the high bit of the Short that GetAsyncKeyState returns,
            ' so only "down right now" counts, not the "pressed since last call" low bit.
            Case -1 : taste = (GetAsyncKeyState(Keys.PageUp) And &H8000S) <> 0
            Case 1 : taste = (GetAsyncKeyState(Keys.PageDown) And &H8000S) <> 0
        End Select

        ' On release, reading resumes if it was running before rolling; otherwise the page number
        ' is announced, unless a first-page or last-page message was already spoken. The page
        ' index is 0-based, so index 2 is announced as 3.
        If Not taste Then
            ' Copied first because the flag is cleared two lines further down, before it is
            ' tested.
            Dim grenzeWarErreicht = seitenSpulGrenzeErreicht
            tmrSeitenSpulen.Stop()
            seitenSpulRichtung = 0
            seitenSpulGrenzeErreicht = False
            If seitenSpulWarAmLesen Then
                StarteLesen()
            ElseIf Not grenzeWarErreicht Then
                SageSystemMeldung(Systemtexte.MSG_PAGE_NUMBER.Replace("{page}", (ErmittleAktuelleSeite() + 1).ToString))
            End If
            seitenSpulWarAmLesen = False
            Exit Sub
        End If

        ' Once a boundary is reached, later ticks do nothing until the key is released, so the
        ' boundary message is spoken only once per hold.
        If Not seitenSpulGrenzeErreicht Then
            Dim aktSeite As Integer = ErmittleAktuelleSeite()
            If seitenSpulRichtung = -1 Then
                If aktSeite > 0 Then
                    aktSeite -= 1
                    ' seitenStartSaetze holds the index of each page's first sentence, so this
                    ' jumps to the top of the previous page.
                    aktuellerSatzIndex = seitenStartSaetze(aktSeite)
                    UpdateSatzStartInRTB()
                    ZeigeSeitenanfangOben()
                    wortIndexImSatz = 0
                    SpieleSpulSound()
                    ' The same word pattern "\b\w+\b" is used everywhere a word index is computed,
                    ' so wortIndexImSatz = 0 and this highlight refer to the same word.
                    Dim w = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                    If w.Count > 0 Then HighlightWort(satzStartInRTB + w(0).Index, w(0).Length)
                    ' Landing on the first page sets the flag at once, so the next tick neither
                    ' moves nor plays the roll sound again; Audio.Stop cuts the roll sound so the
                    ' message is heard.
                    If aktSeite = 0 Then
                        seitenSpulGrenzeErreicht = True
                        My.Computer.Audio.Stop()
                        SageSystemMeldung(Systemtexte.MSG_FIRST_PAGE)
                    End If
                Else
                    ' The tick arrived while already on the first page; only the boundary message
                    ' is given.
                    seitenSpulGrenzeErreicht = True
                    My.Computer.Audio.Stop()
                    SageSystemMeldung(Systemtexte.MSG_FIRST_PAGE)
                End If
            ElseIf seitenSpulRichtung = 1 Then
                ' With 5 pages (Count 5), pages 0 to 3 can still step forward; reaching page 4
                ' sets the boundary at once.
                If aktSeite < seitenStartSaetze.Count - 1 Then
                    aktSeite += 1
                    aktuellerSatzIndex = seitenStartSaetze(aktSeite)
                    UpdateSatzStartInRTB()
                    ZeigeSeitenanfangOben()
                    wortIndexImSatz = 0
                    SpieleSpulSound()
                    Dim w = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                    If w.Count > 0 Then HighlightWort(satzStartInRTB + w(0).Index, w(0).Length)
                    If aktSeite = seitenStartSaetze.Count - 1 Then
                        seitenSpulGrenzeErreicht = True
                        My.Computer.Audio.Stop()
                        SageSystemMeldung(Systemtexte.MSG_LAST_PAGE)
                    End If
                Else
                    seitenSpulGrenzeErreicht = True
                    My.Computer.Audio.Stop()
                    SageSystemMeldung(Systemtexte.MSG_LAST_PAGE)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the page starts from the last page backwards and returns the first one whose start is
    ''' not after the current sentence. With starts {0,12,30} and sentence 15 it returns 1; an index
    ''' behind the last sentence yields the last page. This relies on seitenStartSaetze being
    ''' ascending.
    ''' </summary>
    Private Function ErmittleAktuelleSeite() As Integer
        If seitenStartSaetze.Count = 0 Then Return 0
        For i As Integer = seitenStartSaetze.Count - 1 To 0 Step -1
            If aktuellerSatzIndex >= seitenStartSaetze(i) Then Return i
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Shows "current/total" with a 1-based current page, or an empty label when no pages exist.
    ''' </summary>
    Private Sub AktualisiereSeitenAnzeige()
        If seitenAnzahl <= 0 OrElse seitenStartSaetze.Count = 0 Then
            lblPageFrom.Text = ""
        Else
            Dim aktuelleSeite As Integer = ErmittleAktuelleSeite() + 1
            ' The total comes from seitenAnzahl, not from the list; the page-adding and
            ' page-replacing code keep the two equal.
            lblPageFrom.Text = aktuelleSeite & "/" & seitenAnzahl
        End If
    End Sub

    ''' <summary>
    ''' Keys 1 and 3 (top row or numpad) step one word back or forward and speak only that word;
    ''' keys 4 and 6 step a whole sentence and resume reading aloud from there.
    ''' </summary>
    Private Sub VerarbeiteNavigation(key As Keys)
        If saetze Is Nothing OrElse saetze.Length = 0 Then Exit Sub

        Select Case key
            Case Keys.D1, Keys.D3, Keys.NumPad1, Keys.NumPad3
                ' Leaving Vorlesemodus first means that a SpeakCompleted for the running document
                ' prompt no longer advances to the next sentence.
                aktuellerModus = ProgrammModus.Stoppmodus
                ' After reading to the end the index stands behind the last sentence: step from
                ' behind its last word.
                If aktuellerSatzIndex >= saetze.Length Then
                    aktuellerSatzIndex = saetze.Length - 1
                    UpdateSatzStartInRTB()
                    ' Word count, one past the last word: a step back lands on the last word,
                    ' while a step forward finds no next word or sentence and SprichAktuellesWort
                    ' clamps back to the last word.
                    wortIndexImSatz = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b").Count
                End If
                Dim w = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                If key = Keys.NumPad1 Or key = Keys.D1 Then
                    If wortIndexImSatz > 0 Then
                        wortIndexImSatz -= 1
                    ElseIf aktuellerSatzIndex > 0 Then
                        aktuellerSatzIndex -= 1
                        UpdateSatzStartInRTB()
                        Dim wn = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                        ' A sentence without any word match gets index 0; SprichAktuellesWort then
                        ' speaks nothing for it.
                        wortIndexImSatz = If(wn.Count > 0, wn.Count - 1, 0)
                    End If
                Else
                    ' At the last word of the last sentence neither branch applies, so the same
                    ' word is repeated.
                    If wortIndexImSatz < w.Count - 1 Then
                        wortIndexImSatz += 1
                    ElseIf aktuellerSatzIndex < saetze.Length - 1 Then
                        aktuellerSatzIndex += 1
                        UpdateSatzStartInRTB()
                        wortIndexImSatz = 0
                    End If
                End If
                SprichAktuellesWort()

            Case Keys.D4, Keys.D6, Keys.NumPad4, Keys.NumPad6
                ' The sentence index is clamped to 0..Length-1, so stepping past either end stays
                ' on the first or last sentence.
                If key = Keys.NumPad4 Or key = Keys.D4 _
        Then aktuellerSatzIndex = Math.Max(0, aktuellerSatzIndex - 1) _
        Else aktuellerSatzIndex = Math.Min(saetze.Length - 1, aktuellerSatzIndex + 1)

                ' This must come before StarteLesen, because it sets the segment index to -1,
                ' which makes StarteLesen look up the first segment of the new sentence.
                UpdateSatzStartInRTB()
                wortIndexImSatz = 0
                StarteLesen()
        End Select
    End Sub

    ''' <summary>
    ''' Clamps the word index, highlights the word and speaks just that word in the voice for
    ''' erkannteSpracheKuerzel. Any exception inside ends the call without speech or message.
    ''' </summary>
    Private Sub SprichAktuellesWort()
        Try
            Dim words = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
            If words.Count > 0 Then
                ' Clamps into the sentence's words: index 5 in a 3-word sentence becomes 2.
                wortIndexImSatz = Math.Max(0, Math.Min(wortIndexImSatz, words.Count - 1))
                Dim m As Match = words(wortIndexImSatz)
                letztesWort = m.Value
                HighlightWort(satzStartInRTB + m.Index, m.Length)
                ' The returned prompt is not stored as aktuellerDokumentPrompt, so SpeakProgress
                ' and SpeakCompleted ignore this word and the highlight stays on it.
                AktualisiereSprachParameter()
                WaehleStimmeNachCulture(erkannteSpracheKuerzel)
                aktuellerModus = ProgrammModus.Stoppmodus
                synthesizer.SpeakAsync(letztesWort)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds the RTB offset of the current sentence by locating every sentence from 0 up to the
    ''' current one in turn, each search starting after the previous match. Repeated identical
    ''' sentences therefore resolve to the right occurrence. The cost grows with the sentence index.
    ''' An out-of-range index or an empty RTB leaves the offset at 0.
    ''' </summary>
    Private Sub UpdateSatzStartInRTB()
        satzStartInRTB = 0

        If aktuellerSatzIndex >= 0 AndAlso aktuellerSatzIndex < saetze.Length AndAlso Not String.IsNullOrEmpty(rtbOCR.Text) Then
            ' 1) Gleiche NL-Konvention wie beim Zerlegen verwenden:
            Dim rtbText As String = rtbOCR.Text
            ' Sentences may contain CR, LF or CRLF, while the RTB text uses one convention; the
            ' needle is normalised to the one found in the RTB so ordinal search can match.
            Dim nl As String = If(rtbText.Contains(vbCrLf), vbCrLf, vbLf)

            ' 2) Laufende Suche ab dem Ende des letzten Satzes
            Dim searchStart As Integer = 0
            For si As Integer = 0 To aktuellerSatzIndex
                ' Satz so säubern wie der Zerleger (CR/LF -> gleiche Konvention)
                Dim needle = Regex.Replace(saetze(si), "\r\n|\r|\n", nl)

                ' Ab searchStart suchen (StringComparison.Ordinal ist deterministisch)
                Dim idx = rtbText.IndexOf(needle, searchStart, StringComparison.Ordinal)
                ' A sentence that is not found does not move searchStart, so later sentences are
                ' still searched from the end of the last one found; if the current sentence
                ' itself is missing, its offset falls back to that point, capped at the text
                ' length.
                If idx >= 0 Then
                    If si = aktuellerSatzIndex Then
                        satzStartInRTB = idx
                        Exit For
                    End If
                    ' Nächsten Suchstart hinter das Satzende setzen
                    searchStart = idx + needle.Length
                Else
                    ' Absoluter Notnagel – sollte nicht passieren, aber verhindert Hänger
                    If si = aktuellerSatzIndex Then satzStartInRTB = Math.Min(searchStart, rtbText.Length)
                End If
            Next
        End If

        ' Every reposition clears the segment state, so a caller that must keep a segment index
        ' saves and restores it around this call.
        aktuellerSprechAbschnittIndex = -1
        aktuellerSprechAbschnitt = Nothing
        sprechAbschnittAktiv = False

        ' Every reposition also refreshes the page label.
        AktualisiereSeitenAnzeige()
    End Sub

    ''' <summary>
    ''' Replaces one page's text and language and rebuilds the RTB text, the sentences, the
    ''' languages, the segments and the per-sentence sections from the pages. A page index outside
    ''' 0..seitenAnzahl-1 is ignored.
    ''' </summary>
    Private Sub ErsetzeADFSeiteImDokument(seitenIndex As Integer, neuerText As String, neueSprache As String)
        If seitenIndex < 0 OrElse seitenIndex >= seitenAnzahl Then Exit Sub

        ' 1) Alle ML-Abschnitte sichern, bevor wir die Seite ersetzen
        Dim mlAbschnitteAlle As New List(Of List(Of String))()
        ' The per-sentence languages of every page are saved per page before satzSprachen is
        ' rebuilt, so unchanged pages can keep them by position.
        For s As Integer = 0 To seitenAnzahl - 1
            Dim satzVon = seitenStartSaetze(s)
            ' The last page runs up to saetze.Length because it has no following start entry.
            Dim satzBis = If(s < seitenAnzahl - 1, seitenStartSaetze(s + 1), saetze.Length)
            mlAbschnitteAlle.Add(satzSprachen.Skip(satzVon).Take(satzBis - satzVon).ToList())
        Next

        ' 2) Text und Sprache der Seite ersetzen
        adfSeiten(seitenIndex).Text = neuerText
        adfSeiten(seitenIndex).Sprache = neueSprache

        ' 3) RTB nach Seitenindex aktualisieren
        Dim neueSeitenTexte As New List(Of String)
        For i As Integer = 0 To seitenAnzahl - 1
            neueSeitenTexte.Add(adfSeiten(i).Text)
        Next
        ' Pages are joined with one empty line; page and sentence offsets are later found by
        ' searching this text, not by adding lengths.
        rtbOCR.Text = String.Join(Environment.NewLine & Environment.NewLine, neueSeitenTexte)

        ' 4) Abgeleitete Strukturen nach einheitlichem Verfahren neu aufbauen
        Dim neueSaetze As New List(Of String)
        Dim neueSprachen As New List(Of String)
        seitenStartSaetze.Clear()

        For s As Integer = 0 To seitenAnzahl - 1
            ' Each page's start is the sentence count before its sentences are added: pages of 3
            ' and 5 sentences give starts {0,3}.
            seitenStartSaetze.Add(neueSaetze.Count)
            Dim seitenSaetze = ZerlegeSaetzeEinheitlich(neueSeitenTexte(s))
            neueSaetze.AddRange(seitenSaetze)

            ' The replaced page gets the new language for every sentence. Other pages reuse their
            ' old language by sentence position and use the page language where the old entry is
            ' blank or missing. For example, old {"de","","en"} and 4 sentences now give de, page
            ' language, en, page language.
            If s = seitenIndex Then
                For Each satz In seitenSaetze
                    neueSprachen.Add(neueSprache)
                Next
            Else
                Dim alteMLSaetze = mlAbschnitteAlle(s)
                Dim defaultSprache = adfSeiten(s).Sprache
                For j As Integer = 0 To seitenSaetze.Length - 1
                    If j < alteMLSaetze.Count AndAlso Not String.IsNullOrWhiteSpace(alteMLSaetze(j)) Then
                        neueSprachen.Add(alteMLSaetze(j))
                    Else
                        neueSprachen.Add(defaultSprache)
                    End If
                Next
            End If
        Next

        ' 5) Globale Arrays setzen
        saetze = neueSaetze.ToArray()
        satzSprachen.Clear()
        satzSprachen.AddRange(neueSprachen)

        ' 6) Sprechabschnitte neu aufbauen – mit SatzIndex und StartPosition konsistent zu RTB
        sprechAbschnitte.Clear()
        ' suchPos moves past each page found, so two identical page texts map to successive
        ' occurrences in the RTB.
        Dim suchPos As Integer = 0

        ' Gleiches Kriterium wie oben: CRLF vs. LF bestimmen
        Dim nl As String = If(rtbOCR.Text.Contains(vbCrLf), vbCrLf, vbLf)

        For s As Integer = 0 To seitenAnzahl - 1
            Dim markerText = Regex.Replace(neueSeitenTexte(s), "\r\n|\r|\n", nl)   ' gleiche NL-Konvention
            Dim seitenStartPos = rtbOCR.Text.IndexOf(markerText, suchPos, StringComparison.Ordinal)
            ' If a page is not found, its segments are placed at the end of the previous page.
            If seitenStartPos < 0 Then seitenStartPos = suchPos ' Notnagel
            ' The page's absolute RTB start and its first global sentence index are passed in, so
            ' the segments carry positions and sentence numbers that match the whole document.
            sprechAbschnitte.AddRange(AnalysiereSprechAbschnitteFuerSeite(markerText, s, seitenStartPos, adfSeiten(s).Sprache, seitenStartSaetze(s)))
            suchPos = seitenStartPos + markerText.Length
        Next

        ' 7) ML-Abschnitte komplett neu berechnen
        mlSatzAbschnitte.Clear()
        For i As Integer = 0 To saetze.Length - 1
            mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
        Next

        ' 8) Lesestatus zurücksetzen, RTB neu einfärben
        aktuellerSatzIndex = seitenStartSaetze(seitenIndex)
        wortIndexImSatz = 0
        aktuellerSprechAbschnittIndex = -1
        aktuellerSprechAbschnitt = Nothing
        sprechAbschnittAktiv = False
        UpdateSatzStartInRTB()
        AktualisiereSeitenAnzeige()
        AktualisiereArchivLesezeichen()
        ' Recolouring the whole text also removes the old word highlight from the new text.
        WendeFarbSchemaAn()
    End Sub

    ''' <summary>
    ''' Speaks one segment per call; SpeakCompleted calls it again for the next one. Before
    ''' speaking, it may hand off to an asynchronous page check or to waiting for the next scanned
    ''' page, and then returns without speaking.
    ''' </summary>
    Private Sub StarteLesen()
        ' No segments at all is treated as the end of the document.
        If sprechAbschnitte Is Nothing OrElse sprechAbschnitte.Count = 0 Then
            lbMode.Text = Systemtexte.STATUS_END
            aktuellerModus = ProgrammModus.Stoppmodus
            SageSystemMeldung(Systemtexte.MSG_DOCUMENT_END)
            Exit Sub
        End If

        ' ==========================================================================
        ' Prüfung für optimistisch angefügte Dokumente
        ' ==========================================================================
        If seitenStartSaetze.Count > 0 Then
            Dim aktSeite As Integer = ErmittleAktuelleSeite()
            ' Prüfen, ob die Seite existiert, wir am Anfang stehen und ein Check für diese Seite ansteht
            If aktSeite >= 0 AndAlso aktSeite < seitenStartSaetze.Count AndAlso aktuellerSatzIndex = seitenStartSaetze(aktSeite) Then
                ' aufgeschobeneSeitenPruefungAktiv keeps a second check from starting while one
                ' runs; the check is started without waiting for it.
                If aufgeschobeneSeitenPruefungen.ContainsKey(aktSeite) AndAlso Not aufgeschobeneSeitenPruefungAktiv Then
                    PruefeAngefuegteSeiteVorLesenAsync(aktSeite)
                    Exit Sub ' !!! Das Lesen wird hier zunächst unterbrochen, um die Übersetzung zu prüfen
                End If
            End If
        End If

        ' ==========================================================================
        ' ADF-Erkennung: Falls auf diese Seite noch nicht übersetzt wurde,
        ' muss dies erst nachgeholt werden, bevor vorgelesen wird kann
        ' ==========================================================================
        If adfLaufAktiv AndAlso seitenStartSaetze.Count > 0 Then
            Dim aktSeite As Integer = ErmittleAktuelleSeite()
            ' Nur prüfen, wenn wir uns noch am Anfang der Seite befinden
            If aktSeite >= 0 AndAlso aktSeite < adfSeiten.Count AndAlso aktuellerSatzIndex = seitenStartSaetze(aktSeite) Then
                If Not adfSeiten(aktSeite).UebersetzungGeprueft Then
                    PruefeADFSeiteVorLesenAsync(aktSeite)
                    Exit Sub ' Wir müssen hier warten, bis die Übersetzung fertig ist
                End If
            End If

        End If

        ' Aktuellen Abschnitt bestimmen
        If aktuellerSprechAbschnittIndex < 0 Then
            aktuellerSprechAbschnittIndex = sprechAbschnitte.FindIndex(Function(a) a.SatzIndex = aktuellerSatzIndex AndAlso a.StartPosition >= satzStartInRTB)
            If aktuellerSprechAbschnittIndex < 0 Then
                aktuellerSprechAbschnittIndex = sprechAbschnitte.FindIndex(Function(a) a.SatzIndex >= aktuellerSatzIndex)
            End If
        End If
        ' With no segment left, a scan or OCR that is still running means waiting for more pages,
        ' passing the current segment count; otherwise the end of the document is reached and the
        ' ADF run flag is cleared.
        If aktuellerSprechAbschnittIndex < 0 OrElse aktuellerSprechAbschnittIndex >= sprechAbschnitte.Count Then
            If adfLaufAktiv AndAlso (Not adfScanAbgeschlossen OrElse adfOcrAktiv) Then
                WarteAufNaechsteADFSeiteAsync(sprechAbschnitte.Count)
                Exit Sub
            End If
            adfLaufAktiv = False
            lbMode.Text = Systemtexte.STATUS_END
            aktuellerModus = ProgrammModus.Stoppmodus
            SageSystemMeldung(Systemtexte.MSG_DOCUMENT_END)
            Exit Sub
        End If
        If sprechAbschnitte(aktuellerSprechAbschnittIndex).SatzIndex <> aktuellerSatzIndex Then
            ' A sentence without a segment was skipped: satzStartInRTB moves to the segment's
            ' sentence. UpdateSatzStartInRTB clears the segment index, so it is kept.
            Dim gefundenerIndex As Integer = aktuellerSprechAbschnittIndex
            aktuellerSatzIndex = sprechAbschnitte(gefundenerIndex).SatzIndex
            UpdateSatzStartInRTB()
            aktuellerSprechAbschnittIndex = gefundenerIndex
        End If
        aktuellerSprechAbschnitt = sprechAbschnitte(aktuellerSprechAbschnittIndex)
        ' The sentence and the voice language follow the segment, so a page with several languages
        ' switches voice from segment to segment.
        aktuellerSatzIndex = aktuellerSprechAbschnitt.SatzIndex
        erkannteSpracheKuerzel = aktuellerSprechAbschnitt.Sprache

        lbMode.Text = Systemtexte.STATUS_READING
        AktualisiereSeitenAnzeige()
        aktuellerModus = ProgrammModus.Vorlesemodus
        ' sprechAbschnittAktiv tells SpeakCompleted that a segment was spoken, so it first looks
        ' for another segment of the same sentence.
        sprechAbschnittAktiv = True
        mlAktiv = False

        WaehleStimmeNachCulture(erkannteSpracheKuerzel)


        ' The prompt is kept so that progress and completion events can be matched by reference
        ' against system messages and single words.
        aktuellerDokumentPrompt = synthesizer.SpeakAsync(BereiteTextFuerAusgabeVor(aktuellerSprechAbschnitt.Text))
    End Sub

    ''' <summary>
    ''' When cbSatzzeichen is checked, each . , ! ? : ; is replaced by its spoken word with a space
    ''' on both sides. "Ja, gut." becomes "Ja", space, PUNCT_COMMA, space, space, "gut", space,
    ''' PUNCT_PERIOD, space.
    ''' </summary>
    Private Function BereiteTextFuerAusgabeVor(input As String) As String
        If Not cbSatzzeichen.Checked Then Return input
        Return input.Replace(".", " " & Systemtexte.PUNCT_PERIOD & " ").Replace(",", " " & Systemtexte.PUNCT_COMMA & " ").Replace("!", " " & Systemtexte.PUNCT_EXCLAMATION & " ").Replace("?", " " & Systemtexte.PUNCT_QUESTION & " ").Replace(":", " " & Systemtexte.PUNCT_COLON & " ").Replace(";", " " & Systemtexte.PUNCT_SEMICOLON & " ")
    End Function

    ''' <summary>
    ''' Maps each word the synthesizer reports to a position in the current segment, highlights it
    ''' there, and derives wortIndexImSatz so that word stepping continues from the word just
    ''' spoken.
    ''' </summary>
    Private Sub synthesizer_SpeakProgress(sender As Object, e As Speech.Synthesis.SpeakProgressEventArgs) Handles synthesizer.SpeakProgress
        ' Nur SpeakProgress für den echten Dokumenttext verarbeiten, nicht für Systemmeldungen
        If e.Prompt IsNot aktuellerDokumentPrompt Then
            Exit Sub
        End If

        If aktuellerModus <> ProgrammModus.Vorlesemodus Then
            Exit Sub
        End If

        If aktuellerSprechAbschnitt Is Nothing Then
            Exit Sub
        End If

        letztesWort = e.Text
        If String.IsNullOrWhiteSpace(letztesWort) Then
            Exit Sub
        End If
        Dim sprechZeichen = {Systemtexte.PUNCT_PERIOD, Systemtexte.PUNCT_COMMA, Systemtexte.PUNCT_EXCLAMATION, Systemtexte.PUNCT_QUESTION, Systemtexte.PUNCT_COLON, Systemtexte.PUNCT_SEMICOLON}
        ' The spoken punctuation words added by BereiteTextFuerAusgabeVor do not occur in the
        ' segment text, so they are skipped rather than matched to some unrelated place.
        If cbSatzzeichen.Checked AndAlso sprechZeichen.Contains(letztesWort) Then
            Exit Sub
        End If

        Dim abschnittText As String = aktuellerSprechAbschnitt.Text
        Dim startIndex As Integer = 0

        ' If the last highlight lies in this segment, the search resumes just behind it, so a word
        ' repeated in the segment is matched at its next occurrence. For example, a segment at 100
        ' with a last highlight at 104 of length 3 gives startIndex 7.
        If letzterHighlightStart >= aktuellerSprechAbschnitt.StartPosition AndAlso
           letzterHighlightStart < aktuellerSprechAbschnitt.StartPosition + aktuellerSprechAbschnitt.Laenge Then
            startIndex = letzterHighlightStart - aktuellerSprechAbschnitt.StartPosition + letzteHighlightLaenge
            startIndex = Math.Max(0, Math.Min(startIndex, abschnittText.Length))
        End If

        ' Three tries: a forward search from the last highlight; then the synthesizer's
        ' CharacterPosition, but only if the word really sits there, since that position counts in
        ' the prepared text, which differs when punctuation is spoken; then a search from the
        ' segment start.
        Dim lokaleStartIndex As Integer = abschnittText.IndexOf(letztesWort, startIndex, StringComparison.OrdinalIgnoreCase)
        If lokaleStartIndex < 0 AndAlso e.CharacterPosition >= 0 AndAlso e.CharacterPosition < abschnittText.Length Then
            Dim vergleichsLaenge As Integer = Math.Min(letztesWort.Length, abschnittText.Length - e.CharacterPosition)
            If vergleichsLaenge > 0 AndAlso String.Compare(abschnittText, e.CharacterPosition, letztesWort, 0, vergleichsLaenge, StringComparison.OrdinalIgnoreCase) = 0 Then
                lokaleStartIndex = e.CharacterPosition
            End If
        End If

        If lokaleStartIndex < 0 Then
            lokaleStartIndex = abschnittText.IndexOf(letztesWort, StringComparison.OrdinalIgnoreCase)
        End If

        ' A word that cannot be found leaves the previous highlight in place.
        If lokaleStartIndex < 0 Then
            Exit Sub
        End If


        Dim absoluteStart As Integer = aktuellerSprechAbschnitt.StartPosition + lokaleStartIndex
        Dim laenge As Integer = letztesWort.Length
        ' The length is cut so the selection never reaches past the end of the RTB text.
        If absoluteStart >= 0 AndAlso absoluteStart < rtbOCR.TextLength Then
            laenge = Math.Min(laenge, rtbOCR.TextLength - absoluteStart)
            HighlightWort(absoluteStart, laenge)

            If aktuellerSatzIndex >= 0 AndAlso aktuellerSatzIndex < saetze.Length Then
                ' The word index is the sentence word whose match span contains the offset
                ' relative to satzStartInRTB; an offset in no word span leaves wortIndexImSatz
                ' unchanged.
                Dim satzRelPos = absoluteStart - satzStartInRTB
                Dim words = Regex.Matches(saetze(aktuellerSatzIndex), "\b\w+\b")
                For i As Integer = 0 To words.Count - 1
                    Dim wort = words(i)
                    If satzRelPos >= wort.Index AndAlso satzRelPos < wort.Index + wort.Length Then
                        wortIndexImSatz = i
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles three completions: a system message, a cancelled document prompt and a finished
    ''' document prompt. Only the last one advances reading, and only in Vorlesemodus.
    ''' </summary>
    Private Sub synthesizer_SpeakCompleted(sender As Object, e As Speech.Synthesis.SpeakCompletedEventArgs) Handles synthesizer.SpeakCompleted

        ' Systemmeldung abgeschlossen
        If e.Prompt Is aktuellerSystemPrompt Then
            aktuellerSystemPrompt = Nothing
            systemMeldungAktiv = False
            Exit Sub
        End If

        If e.Prompt Is aktuellerDokumentPrompt Then
            ' A cancelled document prompt, for example from SpeakAsyncCancelAll in
            ' SageSystemMeldung, is only forgotten and does not advance the position.
            If e.Cancelled Then
                aktuellerDokumentPrompt = Nothing
                Exit Sub
            End If
            aktuellerDokumentPrompt = Nothing
            If aktuellerModus = ProgrammModus.Vorlesemodus Then
                If sprechAbschnittAktiv Then
                    sprechAbschnittAktiv = False
                    ' If the next segment belongs to the same sentence it is read at once, keeping
                    ' satzStartInRTB; otherwise this falls through to the next sentence.
                    aktuellerSprechAbschnittIndex += 1
                    If aktuellerSprechAbschnittIndex < sprechAbschnitte.Count Then
                        Dim neuerAbschnitt = sprechAbschnitte(aktuellerSprechAbschnittIndex)
                        If aktuellerSprechAbschnitt IsNot Nothing AndAlso
                        neuerAbschnitt.SatzIndex = aktuellerSprechAbschnitt.SatzIndex Then
                            StarteLesen()
                            Exit Sub
                        End If
                    End If
                End If
                ' This can step past the last sentence; StarteLesen then finds no segment and
                ' either waits for more scanned pages or reports the end.
                aktuellerSatzIndex += 1
                wortIndexImSatz = 0
                aktuellerSprechAbschnitt = Nothing
                ' This also sets the segment index to -1, so StarteLesen looks up the new
                ' sentence's first segment.
                UpdateSatzStartInRTB()
                StarteLesen()
            End If
        End If
    End Sub

    ' Seite aus der Bilddatei scanPfad statt vom Scanner (nichts im Programm setzt es).
    Private ReadOnly settingsArchivFileToPage As Boolean = False

    ''' <summary>
    ''' Scannt eine Seite entweder mit Vorbereitung des Einzugs (NAPS2-Switches)
    ''' oder direkt im Option-Dialog (Standardverhalten).
    ''' </summary>
    Private Function ScanneEineSeiteAsync(adfAktiv As Boolean, datei As String) As Task(Of Boolean)

        ' The scan runs on its own thread, and the task is completed through this
        ' TaskCompletionSource with whether the target file exists afterwards. The text, language
        ' and label outputs are discarded.
        Dim tcs As New TaskCompletionSource(Of Boolean)()

        ' --- eigentlicher WIA/NAPS2-Scan ---
        Dim t = New Threading.Thread(
        Sub()
            Dim outText As String, outLang As String, outLabel As String
            If settingsArchivFileToPage Then
                ArchivFileToPageScan(adfAktiv, datei, outText, outLang, outLabel)
            Else
                ScanKeepModalMatrix(adfAktiv, datei, outText, outLang, outLabel)
            End If

            ' True only when the page was written; the caller inserts it.
            tcs.TrySetResult(IO.File.Exists(datei))
        End Sub) With {.IsBackground = True}

        ' COM dialogs need a single-threaded apartment, and it must be set before Start.
        t.SetApartmentState(Threading.ApartmentState.STA)
        ' As a background thread it does not keep the process alive if the form closes during a
        ' scan.
        t.Start()

        Return tcs.Task

    End Function

    ''' <summary>
    ''' Scannt eine Seite über WIA in datei (ADF: Einzug, sonst Flachbett). Ein WIA-Fehler
    ''' (Papier leer, kein Gerät) hinterlässt keine Datei.
    ''' </summary>
    Private Sub ScanKeepModalMatrix(adfAktiv As Boolean, datei As String, ByRef outText As String, ByRef outLang As String, ByRef outLabel As String)
        ' The three outputs are always returned empty.
        outText = "" : outLang = "" : outLabel = ""
        Try
            ' Late-bound COM: the device dialog and the transfer dialog run on this STA thread;
            ' the handling property chooses the feeder or the flatbed.
            Dim dlg = CreateObject("WIA.CommonDialog")
            Dim dev = dlg.ShowSelectDevice(1, False, False)
            dev.Properties("Document Handling Select").Value = If(adfAktiv, 1, 2)
            Dim img = dlg.ShowTransfer(dev.Items(1), "{B96B3CAE-0728-11D3-9D7B-0000F81EF32E}", False)
            ' An existing target file is removed before SaveFile writes the new image.
            If IO.File.Exists(datei) Then IO.File.Delete(datei)
            img.SaveFile(datei)
        Catch ex As Runtime.InteropServices.COMException
        End Try
    End Sub

    ''' <summary>
    ''' Nimmt die Seite aus der Bilddatei scanPfad statt vom Scanner.
    ''' </summary>
    Private Sub ArchivFileToPageScan(adfAktiv As Boolean, datei As String, ByRef outText As String, ByRef outLang As String, ByRef outLabel As String)
        outText = "" : outLang = "" : outLabel = ""
        ' The copy overwrites the target; if scanPfad is missing, nothing is written and the
        ' caller's task yields False.
        If IO.File.Exists(scanPfad) Then IO.File.Copy(scanPfad, datei, True)
    End Sub

    ''' <summary>
    ''' The first page (adfGeladeneSeiten = 0) starts a new document; later pages are appended. In
    ''' both cases the page text is expected to already sit at the end of rtbOCR, since the new
    ''' page's RTB offset is computed from the current text length.
    ''' </summary>
    Private Sub FuegeFinalisierteADFSeiteEin(text As String, sprache As String)
        ' The rotation is taken from the page entry with index adfGeladeneSeiten if it exists,
        ' else none.
        letzteRotation = If(adfGeladeneSeiten < adfSeiten.Count, adfSeiten(adfGeladeneSeiten).Rotation, Windows.Graphics.Imaging.BitmapRotation.None)

        If adfGeladeneSeiten = 0 Then
            aktuelleArchivDatei = ""
            erkannteSpracheKuerzel = sprache
            saetze = ZerlegeSaetzeEinheitlich(text)
            seitenAnzahl = 1
            seitenStartSaetze.Clear() : seitenStartSaetze.Add(0)
            satzSprachen.Clear()
            ' satzSprachen must end up with one entry per sentence, because the loop below indexes
            ' it in parallel with saetze.
            AktualisiereSatzSprachenMitKontext(sprache)
            sprechAbschnitte.Clear()
            ' Offset 0 and sentence 0: the first page starts both the RTB text and the sentence
            ' list.
            sprechAbschnitte.AddRange(AnalysiereSprechAbschnitteFuerSeite(text, 0, 0,
            sprache, 0))
            mlSatzAbschnitte.Clear()
            For i As Integer = 0 To saetze.Length - 1
                mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
            Next

            ' Zähler zurücksetzen beim Start neuer Lesung
            ResetNavigationsMarken()
            endScrollAktiv = False
            SpieleNotifySound()
        Else
            ' Wichtig - speichere alte Sätze vor der Modifikation
            Dim alteSaetze = New List(Of String)(saetze)

            Dim alteSatzAnzahl = alteSaetze.Count
            ' The new page starts at the old sentence count: with 12 sentences before, its first
            ' sentence is 12.
            seitenStartSaetze.Add(alteSatzAnzahl)

            Dim neueSaetze = ZerlegeSaetzeEinheitlich(text)

            ' RTB-Startposition der neuen Seite
            Dim rtbPos = rtbOCR.TextLength - text.Length

            ' Neue Sätze zu Arrays hinzufügen (nicht ersetzen!)
            Dim kombinierteSaetze = New List(Of String)(alteSaetze)
            kombinierteSaetze.AddRange(neueSaetze)
            saetze = kombinierteSaetze.ToArray()

            ' Sprachen hinzufügen
            For Each satz In neueSaetze
                ' Empty placeholders keep satzSprachen parallel to saetze until
                ' AktualisiereSatzSprachenMitKontext fills them.
                satzSprachen.Add("")
            Next
            AktualisiereSatzSprachenMitKontext(sprache)
            ' mlSatzAbschnitte stays parallel to saetze: one entry per new sentence.
            For i As Integer = alteSatzAnzahl To saetze.Length - 1
                mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
            Next
            ' seitenAnzahl is passed before it is raised, so it is the 0-based index of the new
            ' page.
            sprechAbschnitte.AddRange(AnalysiereSprechAbschnitteFuerSeite(text, seitenAnzahl, rtbPos, sprache, alteSatzAnzahl))
            seitenAnzahl += 1
            SpieleNotifySound()
        End If

        AktualisiereSeitenAnzeige()
        AktualisiereArchivLesezeichen()
        WendeFarbSchemaAn()

    End Sub

    ''' <summary>
    ''' Restores the previous highlight to the plain colours and marks the new range black on
    ''' yellow. Once the word passes 75% of the visible height, it scrolls three lines, or once to
    ''' the very end. LockWindowUpdate suppresses redrawing during the selection changes and is
    ''' released on both paths.
    ''' </summary>
    Private Sub HighlightWort(s As Integer, l As Integer)
        Try
            LockWindowUpdate(rtbOCR.Handle)
            ' -1 means no previous highlight to restore.
            If letzterHighlightStart <> -1 Then
                rtbOCR.Select(letzterHighlightStart, letzteHighlightLaenge)
                rtbOCR.SelectionBackColor = rtbOCR.BackColor
                rtbOCR.SelectionColor = rtbOCR.ForeColor
            End If
            rtbOCR.Select(s, l)
            rtbOCR.SelectionBackColor = Color.Black
            rtbOCR.SelectionColor = Color.Yellow
            letzterHighlightStart = s : letzteHighlightLaenge = l
            Dim pt = rtbOCR.GetPositionFromCharIndex(s)
            ' With a client height of 400 the threshold is 300 pixels.
            Dim scrollThreshold As Integer = CInt(rtbOCR.ClientSize.Height * 0.75)
            If pt.Y > scrollThreshold AndAlso Not endScrollAktiv Then
                Dim visibleCharIndex As Integer = rtbOCR.GetCharIndexFromPosition(New Point(rtbOCR.ClientSize.Width - 5, rtbOCR.ClientSize.Height - 5))
                Dim visibleLine As Integer = rtbOCR.GetLineFromCharIndex(visibleCharIndex)
                Dim lastLine As Integer = rtbOCR.GetLineFromCharIndex(Math.Max(0, rtbOCR.TextLength - 1))
                ' If the bottom visible line is not yet the last line, the caret is moved to the
                ' line three below the first visible line and scrolled into view, then the word
                ' selection is restored.
                If visibleLine < lastLine Then
                    Dim firstVisibleLine As Integer = rtbOCR.GetLineFromCharIndex(rtbOCR.GetCharIndexFromPosition(New Point(1, 1)))
                    Dim newFirstVisibleLine As Integer = Math.Max(0, firstVisibleLine + 3)
                    Dim newFirstCharIndex As Integer = rtbOCR.GetFirstCharIndexFromLine(newFirstVisibleLine)
                    If newFirstCharIndex >= 0 Then
                        rtbOCR.Select(newFirstCharIndex, 0)
                        rtbOCR.ScrollToCaret()
                        rtbOCR.Select(s, l)
                    End If
                Else
                    ' At the end of the text, endScrollAktiv stops further automatic scrolling
                    ' until a new document clears it; EM_LINESCROLL adds one more line after
                    ' scrolling to the end.
                    endScrollAktiv = True
                    rtbOCR.Select(rtbOCR.TextLength, 0)
                    rtbOCR.ScrollToCaret()
                    SendMessage(rtbOCR.Handle, EM_LINESCROLL, IntPtr.Zero, New IntPtr(1))
                    rtbOCR.Select(s, l)
                End If
            End If
            LockWindowUpdate(IntPtr.Zero)
        Catch
            LockWindowUpdate(IntPtr.Zero)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the scheme to text and background colours, swaps them when inverted, and applies them
    ''' to the control and to every character. A scheme not listed keeps both colours at their
    ''' default value.
    ''' </summary>
    Private Sub WendeFarbSchemaAn()
        Dim textFarbe, hintergrundFarbe As Color
        Select Case aktuellesSchema
            Case FarbSchema.Weiss
                textFarbe = Color.Black : hintergrundFarbe = Color.White
            Case FarbSchema.Gelb
                textFarbe = Color.Black : hintergrundFarbe = Color.Yellow
            Case FarbSchema.Gruen
                textFarbe = Color.Black : hintergrundFarbe = Color.LimeGreen
            Case FarbSchema.Hellblau
                textFarbe = Color.Black : hintergrundFarbe = Color.LightBlue
            Case FarbSchema.Rot
                textFarbe = Color.Black : hintergrundFarbe = Color.Red
            Case FarbSchema.Dunkelblau
                textFarbe = Color.White : hintergrundFarbe = Color.DarkBlue
        End Select
        If istInvertiert Then
            Dim temp = textFarbe : textFarbe = hintergrundFarbe : hintergrundFarbe = temp
        End If
        LockWindowUpdate(rtbOCR.Handle)
        rtbOCR.BackColor = hintergrundFarbe : rtbOCR.ForeColor = textFarbe
        ' Selecting everything recolours runs that already carry their own selection colours, such
        ' as the word highlight, which BackColor and ForeColor alone would not change.
        rtbOCR.SelectAll() : rtbOCR.SelectionBackColor = hintergrundFarbe : rtbOCR.SelectionColor = textFarbe : rtbOCR.DeselectAll()
        LockWindowUpdate(IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Dropped while the status label shows reading, unless wichtig is set. Otherwise all queued
    ''' speech is cancelled, which completes a running document prompt as cancelled without
    ''' advancing, and the message is spoken in the UI language's voice.
    ''' </summary>
    Private Sub SageSystemMeldung(m As String, Optional wichtig As Boolean = False)

        If lbMode.Text = Systemtexte.STATUS_READING AndAlso Not wichtig Then
            Exit Sub
        End If

        ' Verhindere stille Warteschlangen-Blockade.
        synthesizer.SpeakAsyncCancelAll()

        ' Sofortigen Moduswechsel erzwingen.
        aktuellerModus = ProgrammModus.Systemmodus

        ' The voice is chosen from the UI culture's two-letter language code in upper case, not
        ' from the document language.
        AktualisiereSprachParameter()
        WaehleStimmeNachCulture(lisaUICulture.TwoLetterISOLanguageName.ToUpper())

        ' Cleared again in SpeakCompleted when this prompt finishes; aktuellerModus stays
        ' Systemmodus until StarteLesen or navigation changes it.
        systemMeldungAktiv = True
        aktuellerSystemPrompt = synthesizer.SpeakAsync(m)


    End Sub

End Class
