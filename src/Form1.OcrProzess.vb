' Runs the scan, OCR and read-aloud flow and offers a translation before a page is read.
' StarteOcrProzess either runs a feeder-scanner (ADF) loop that fills adfScanQueue for the
' concurrently started VerarbeiteADFScanQueueAsync, or handles one scan or an existing file.
' FinalisiereADFSeiteAsync waits for a recognized page in adfSeiten, appends it to rtbOCR, offers
' a translation and inserts it. The two Pruefe…VorLesenAsync functions make that offer for a page
' that is about to be read. All of them share saetze, satzSprachen, seitenStartSaetze and
' sprechAbschnitte and the reading-position fields, and where they get that far they reset the
' position to the page start and then call StarteLesen.
Imports System.IO
Imports LISA6.LISA6.Systemtexte

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Acts only when a deferred check is stored for this page and no other check is running. The
    ''' entry is removed first, so each deferred check runs at most once.
    ''' </summary>
    Private Async Function PruefeAngefuegteSeiteVorLesenAsync(seitenIndex As Integer) As Task
        Dim auftrag As UebersetzungsAuftrag = Nothing

        If Not aufgeschobeneSeitenPruefungAktiv AndAlso
           aufgeschobeneSeitenPruefungen.TryGetValue(seitenIndex, auftrag) Then

            aufgeschobeneSeitenPruefungen.Remove(seitenIndex)
            ' Set before the Await, so a call for another page that arrives while the offer is
            ' open skips the check entirely.
            aufgeschobeneSeitenPruefungAktiv = True

            Try
                Dim originalText As String = auftrag.Text
                ' A Nothing result leaves the method at once: the reading position is not reset
                ' and StarteLesen is not called, while Finally still clears the flag.
                Dim ersetzenderText As String = Await PruefeUebersetzungsAngebot(auftrag.Sprache, originalText)

                If ersetzenderText Is Nothing Then Return

                If ersetzenderText <> originalText Then
                    ' The replacing text counts as being in the UI language, in upper case, e.g.
                    ' "DE".
                    Dim uiSprache As String = lisaUICulture.TwoLetterISOLanguageName.ToUpper()

                    ' 1. Satz-Liste aufbauen
                    Dim saetzeProSeite As New List(Of String)
                    Dim satzSprachenProSeite As New List(Of List(Of String))
                    Dim seitenSpracheFallback As New List(Of String)
                    ' Rebuilds one text per page from the flat sentence array. For example, with
                    ' seitenStartSaetze = [0, 5] and 8 sentences, page 0 gets sentences 0–4 and
                    ' page 1 gets sentences 5–7.
                    For s As Integer = 0 To seitenAnzahl - 1

                        Dim seitenStart As Integer = seitenStartSaetze(s)
                        Dim seitenEnde As Integer = If(s < seitenAnzahl - 1, seitenStartSaetze(s + 1), saetze.Length)
                        Dim seitenText As String = String.Join(" ",
                        saetze.Skip(seitenStart).Take(seitenEnde - seitenStart))
                        saetzeProSeite.Add(seitenText)

                        Dim abschnittsSprachen As List(Of String) =
                        satzSprachen.Skip(seitenStart).Take(seitenEnde - seitenStart).ToList()
                        satzSprachenProSeite.Add(abschnittsSprachen)

                        ' The page fallback is the first non-blank sentence language on that page,
                        ' or the UI language if there is none.
                        Dim fallbackSprache As String = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
                        For Each ls In abschnittsSprachen
                            If Not String.IsNullOrWhiteSpace(ls) Then
                                fallbackSprache = ls
                                Exit For
                            End If
                        Next
                        seitenSpracheFallback.Add(fallbackSprache)

                    Next

                    'UEbersetzten Text korrigieren

                    saetzeProSeite(seitenIndex) = ersetzenderText

                    ' The replaced page gets the UI language as its fallback, which is then passed
                    ' to AnalysiereSprechAbschnitteFuerSeite below.
                    seitenSpracheFallback(seitenIndex) = uiSprache

                    ' Pages are separated by a blank line, the same separator
                    ' FinalisiereADFSeiteAsync uses when it appends pages.
                    rtbOCR.Text = String.Join(Environment.NewLine & Environment.NewLine, saetzeProSeite)

                    Dim neueSaetze As New List(Of String)
                    Dim neueSatzSprachen As New List(Of String)
                    ' Rebuilt in step with the re-split: each page starts at the number of
                    ' sentences collected so far.
                    seitenStartSaetze.Clear()

                    For s As Integer = 0 To seitenAnzahl - 1

                        seitenStartSaetze.Add(neueSaetze.Count)
                        Dim texteVonSeite() As String =
                            ZerlegeSaetzeEinheitlich(saetzeProSeite(s))
                        neueSaetze.AddRange(texteVonSeite)

                        If s = seitenIndex Then

                            For Each satzText As String In texteVonSeite
                                neueSatzSprachen.Add(uiSprache)
                            Next

                        Else
                            Dim originalSprachen As List(Of String) = satzSprachenProSeite(s)
                            Dim fallback As String = seitenSpracheFallback(s)

                            ' For example, old languages ["DE", "", "EN"] with four new sentences
                            ' give DE, fallback, EN, fallback.
                            For sprachIdx As Integer = 0 To texteVonSeite.Length - 1
                                If sprachIdx < originalSprachen.Count AndAlso
                                    Not String.IsNullOrWhiteSpace(originalSprachen(sprachIdx)) Then
                                    neueSatzSprachen.Add(originalSprachen(sprachIdx))
                                Else
                                    neueSatzSprachen.Add(fallback)
                                End If
                            Next

                        End If

                    Next

                    ' saetze and satzSprachen must stay index-aligned, because the loop below
                    ' reads both with the same i.
                    saetze = neueSaetze.ToArray()

                    satzSprachen.Clear()
                    satzSprachen.AddRange(neueSatzSprachen)

                    sprechAbschnitte.Clear()
                    Dim textIndex As Integer = 0
                    For s As Integer = 0 To seitenAnzahl - 1

                        ' The search starts after the previous page, so identical page texts map
                        ' to different offsets. If the text is not found, the current offset is
                        ' used.
                        Dim seitenTextIndex As Integer =
                            rtbOCR.Text.IndexOf(saetzeProSeite(s), textIndex, StringComparison.Ordinal)
                        If seitenTextIndex < 0 Then seitenTextIndex = textIndex

                        sprechAbschnitte.AddRange(
                            AnalysiereSprechAbschnitteFuerSeite(saetzeProSeite(s), s,
                                                                seitenTextIndex, seitenSpracheFallback(s),
                                                                seitenStartSaetze(s)))

                        ' The next page is searched for after the end of this one.
                        textIndex = seitenTextIndex + saetzeProSeite(s).Length

                    Next

                    ' One ML section list is built per sentence, so it is rebuilt whenever saetze
                    ' changes.
                    mlSatzAbschnitte.Clear()
                    For i As Integer = 0 To saetze.Length - 1
                        mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
                    Next

                    AktualisiereArchivLesezeichen()
                    WendeFarbSchemaAn()

                End If
            Catch ex As Exception
            Finally
                ' The flag is cleared on every exit from the Try, so later deferred pages can be
                ' checked.
                aufgeschobeneSeitenPruefungAktiv = False
            End Try

            ' 3. Leseposition AUSSERHALB des if-Blocks – bereinigte Satzliste gilt bereits
            If seitenIndex >= 0 AndAlso seitenIndex < seitenStartSaetze.Count Then
                ' Bounds-checked because seitenStartSaetze may have been rebuilt above.
                aktuellerSatzIndex = seitenStartSaetze(seitenIndex)
            End If
            wortIndexImSatz = 0
            aktuellerSprechAbschnittIndex = -1
            aktuellerSprechAbschnitt = Nothing
            sprechAbschnittAktiv = False
            UpdateSatzStartInRTB()
            ZeigeSeitenanfangOben()

            StarteLesen()

        End If

    End Function

    ''' <summary>
    ''' Offers the translation at most once per ADF page. The page is read directly if it was
    ''' already checked or is already in the UI language.
    ''' </summary>
    Private Async Function PruefeADFSeiteVorLesenAsync(
                                                      seitenIndex As Integer) As Task

        If seitenIndex < 0 OrElse seitenIndex >= adfSeiten.Count Then Return
        Dim adfSeite As ADFSeite = adfSeiten(seitenIndex)

        'Uebersetzung nur einmal anzeigen pro Seite
        If adfSeite.UebersetzungGeprueft Then
            StarteLesen()
            Return
        End If
        ' Marked before the Await, so a repeated call for this page goes straight to reading, even
        ' if this offer later returns Nothing.
        adfSeite.UebersetzungGeprueft = True

        ' Both sides are upper-cased, so "de" and "DE" count as the same language.
        Dim uiSprache As String = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
        'Pruefen, ob Uebersetzung vorliegt
        If adfSeite.Sprache.ToUpper() = uiSprache Then
            StarteLesen()
            Return
        End If

        Dim originalText As String = adfSeite.Text
        ' A Nothing result ends the method without resetting the position or starting to read.
        Dim ersetzenderText As String = Await PruefeUebersetzungsAngebot(adfSeite.Sprache, originalText)

        'PruefeUebersetzungsAngebot() liefert original zurueck wenn nicht geklappt hat
        If ersetzenderText Is Nothing Then Return

        ' Only changed text replaces the page. adfSeite is updated afterwards, so the page then
        ' carries the UI language.
        If ersetzenderText <> originalText Then
            'Text mit Uebersetzung ersetzen
            ErsetzeADFSeiteImDokument(seitenIndex, ersetzenderText, uiSprache)
            adfSeite.Text = ersetzenderText
            adfSeite.Sprache = uiSprache
        End If

        ' Leseposition auf Anfang der Seite setzen.
        aktuellerSatzIndex = seitenStartSaetze(seitenIndex)
        wortIndexImSatz = 0
        ' -1 together with sprechAbschnittAktiv = False makes reading restart sentence by sentence
        ' at the page's first sentence.
        aktuellerSprechAbschnittIndex = -1     'satzweise lesen
        aktuellerSprechAbschnitt = Nothing
        sprechAbschnittAktiv = False
        UpdateSatzStartInRTB()
        ZeigeSeitenanfangOben()

        StarteLesen()

    End Function

    ''' <summary>
    ''' Startet den Ablauf, der während des Vorlesen von "scanAscanner" die Seiten einliest, OCRed und vorliest.
    ''' </summary>
    Private Async Function WarteAufNaechsteADFSeiteAsync(
                                                        alteAbschnittAnzahl As Integer) As Task
        ' Warten bis eine neue Seite fertig geOCRed ist.

        While adfLaufAktiv AndAlso
            sprechAbschnitte.Count <= alteAbschnittAnzahl AndAlso
            (Not adfScanAbgeschlossen OrElse adfOcrAktiv)
            ' Polls every 100 ms. Reading restarts when a new speech section exists, when the run
            ' stops, or when scanning is finished and OCR is idle.
            Await Task.Delay(100)
        End While

        StarteLesen()

    End Function

    ''' <summary>
    ''' The scanner plus ADF mode runs a multi-page loop; the scanner alone scans one page;
    ''' otherwise the existing file at scanPfad is processed.
    ''' </summary>
    Private Async Function StarteOcrProzess(Optional seiteAnfuegen As Boolean = False) As Task

        ' Translation decisions are cleared, so each run starts without earlier choices.
        uebersetzungsEntscheidungen.Clear()

        isScanning = True
        lbMode.Text = STATUS_SCAN

        Try
            If rbScanner.Checked AndAlso IstADFModus() Then
                ' ADF state is reset before the consumer starts. adfOcrAktiv is True from the
                ' outset, so waiting loops do not treat the run as already finished.
                adfSeiten.Clear()
                SyncLock adfScanQueue
                    adfScanQueue.Clear()
                End SyncLock
                adfScanAbgeschlossen = False
                adfOcrAktiv = True
                adfLaufAktiv = True
                adfGeladeneSeiten = 0              'wird als gueltiger Startindex benoetigt beim ersten aufruf von StarteLesen()
                adfFinalisierungAktiv = False
                ' Not awaited: the consumer runs alongside this loop and is woken by
                ' adfQueueSignal.
                VerarbeiteADFScanQueueAsync()

                Dim seitenNummer As Integer = 0
                Dim scansOrdner As String = "C:\LISA6\Scans"
                Dim adfTemp As String

                Do

                    ' Each page gets its own file, so queued files are not overwritten before the
                    ' consumer reads them.
                    adfTemp = Path.Combine(scansOrdner, $"ADF_{Guid.NewGuid():N}.jpg")    'einzigartiger Dateiname

                    Dim hatWeitereSeite As Boolean = Await ScanneEineSeiteAsync(True, adfTemp)

                    ' Ende erkennen.
                    If Not hatWeitereSeite Then
                        ' When no further page comes, the unused temp file is discarded.
                        Try
                            If File.Exists(adfTemp) Then File.Delete(adfTemp)
                        Catch
                        End Try
                        Exit Do
                    End If

                    ' Enqueued under the lock because the consumer reads the queue concurrently.
                    ' Release then signals once per page.
                    SyncLock adfScanQueue
                        adfScanQueue.Enqueue(New ADFScanAuftrag With {.Index = seitenNummer,
                                                                    .Datei = adfTemp})
                    End SyncLock
                    adfQueueSignal.Release()
                    ' The counter is the page index and also caps a run at 200 pages.
                    seitenNummer += 1

                Loop While seitenNummer < 200

                adfScanAbgeschlossen = True
                ' The extra Release lets a consumer waiting on the signal wake up and see that
                ' scanning is complete.
                adfQueueSignal.Release()

            ElseIf rbScanner.Checked Then
                Dim scansOrdner As String = "C:\LISA6\Scans"
                Dim adfTemp As String = Path.Combine(scansOrdner, $"ADF_{Guid.NewGuid():N}.jpg")

                ' Einzelscan aufrufen.
                Dim gescannt As Boolean = Await ScanneEineSeiteAsync(False, adfTemp)
                If gescannt Then
                    ' The temp file is deleted afterwards, whether or not the scan succeeded.
                    Await VerarbeiteScanSeite(adfTemp, seiteAnfuegen)
                End If
                Try
                    If File.Exists(adfTemp) Then File.Delete(adfTemp)
                Catch
                End Try

            Else
                ' Nothing happens if the file at scanPfad does not exist.
                If File.Exists(scanPfad) Then Await VerarbeiteScanSeite(scanPfad, seiteAnfuegen)
            End If

        Finally
            ' isScanning is reset even if scanning or processing throws.
            isScanning = False
        End Try

    End Function

    ''' <summary>
    ''' Returns True once the page is shown, inserted and reading has started. It returns False when
    ''' another finalization is running, the page never arrives, the text is blank, or the offer
    ''' returns Nothing.
    ''' </summary>
    Private Async Function FinalisiereADFSeiteAsync(index As Integer) As Task(Of Boolean)

        ' Only one page is finalized at a time. A concurrent call returns False at once, also
        ' while the first still waits for its page.
        If adfFinalisierungAktiv Then Return False

        adfFinalisierungAktiv = True
        Try
            ' Warten bis die Seite per OCR erkannt wurde.
            While adfSeiten.Count <= index
                ' Wenn das ADF-Dokument vollständig eingescannt ist und die OCR nicht mehr laeuft,
                ' dann sofort aussteigen.
                If adfScanAbgeschlossen AndAlso Not adfOcrAktiv Then Return False
                ' The loop exits only when the page arrives or scanning and OCR have both ended.
                Await Task.Delay(100)
            End While

            Dim adfSeite As ADFSeite = adfSeiten(index)

            If String.IsNullOrWhiteSpace(adfSeite.Text) Then Return False

            Dim originalText As String = adfSeite.Text
            ' Taken before the Await because the replacement below needs the span of the original
            ' text.
            Dim originalLength As Integer = adfSeite.Text.Length

            Dim abschnittsStart As Integer
            ' The first page replaces the box. Later pages are appended after a blank line, and
            ' abschnittsStart points just past that separator.
            If index = 0 Then
                rtbOCR.Text = adfSeite.Text
                abschnittsStart = 0
            Else
                rtbOCR.AppendText(Environment.NewLine & Environment.NewLine)
                abschnittsStart = rtbOCR.TextLength
                rtbOCR.AppendText(adfSeite.Text)
            End If

            Dim ersetzenderText As String = Await PruefeUebersetzungsAngebot(adfSeite.Sprache, adfSeite.Text)
            If ersetzenderText Is Nothing Then Return False

            Dim spracheDerSeite As String = adfSeite.Sprache

            If ersetzenderText <> originalText Then
                'falls Benutzer übersetzt wünscht
                rtbOCR.Select(abschnittsStart, originalLength)
                rtbOCR.SelectedText = ersetzenderText  'ersetzt originalText mit ersetzenderText
                rtbOCR.Select(abschnittsStart, 0)
                ' A translated page is tagged with the UI language.
                spracheDerSeite = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
            End If

            FuegeFinalisierteADFSeiteEin(ersetzenderText, spracheDerSeite)
            ' adfGeladeneSeiten counts the finalized pages, i.e. the next page index.
            adfGeladeneSeiten = index + 1

            ' seitenStartSaetze(index) must exist at this point, so FinalisiereADFSeiteAsync
            ' depends on the page having been added by the call above.
            aktuellerSatzIndex = seitenStartSaetze(index)
            wortIndexImSatz = 0
            aktuellerSprechAbschnittIndex = -1
            aktuellerSprechAbschnitt = Nothing
            sprechAbschnittAktiv = False
            UpdateSatzStartInRTB()


            StarteLesen()
            Return True

        Finally
            ' The flag is cleared on every return path, so the next page can be finalized.
            adfFinalisierungAktiv = False
        End Try

    End Function

End Class
