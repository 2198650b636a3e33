' A scanned page image is shown in the preview, and Windows OCR is run on it in four rotations on
' a worker thread, keeping the rotation whose text best matches a language. The cleaned text then
' takes one of three paths. It is inserted before the current page when that one-shot flag is set,
' appended as a new page when seiteAnfuegen is set, or otherwise replaces the whole document. All
' paths must keep saetze, seitenStartSaetze, satzSprachen, mlSatzAbschnitte, sprechAbschnitte,
' seitenAnzahl and the text in rtbOCR consistent with each other, since they are indexed by
' sentence, page or text position. The call chain is VerarbeiteScanSeite, then
' AnalysiereScanSeite, then AnalysiereScanSeite_inThread, then PerformOCRWithResult once per
' rotation.
Imports System.Text.RegularExpressions
Imports LISA6.LISA6

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Methoden"

    Private Async Function VerarbeiteScanSeite(datei As String, seiteAnfuegen As Boolean) As Task
        If pbPreview.Image IsNot Nothing Then
            ' The old preview bitmap is disposed before it is replaced, so its image resources are
            ' released on every scan.
            pbPreview.Image.Dispose()
        End If
        ' The image is copied into a new Bitmap and the loaded one is disposed, because
        ' Image.FromFile keeps the file locked while that image lives.
        Dim prevImg As Image = Image.FromFile(datei)
        Try
            pbPreview.Image = New Bitmap(prevImg)
        Finally
            prevImg.Dispose()
        End Try
        pbPreview.SizeMode = PictureBoxSizeMode.Zoom

        Dim ocrErgebnis = Await AnalysiereScanSeite(datei)
        ' Nothing means no rotation produced an OCR result, so the document is left unchanged and
        ' no message is spoken.
        If ocrErgebnis Is Nothing Then Return

        Dim erkannterText As String = ocrErgebnis.Text
        Dim erkannteSprache As String = ocrErgebnis.Sprache
        ' The rotation is stored even when the text turns out to be empty below.
        letzteRotation = ocrErgebnis.Rotation

        If String.IsNullOrWhiteSpace(erkannterText) Then
            SageSystemMeldung(Systemtexte.MSG_NO_TEXT_RECOGNIZED, False)
            Return
        End If

        ' For example, "Hallo\r\n\tWelt  !" first becomes "Hallo Welt  !", and the second replace
        ' collapses the double space to give "Hallo Welt !".
        Dim bereinigterText As String = Regex.Replace(erkannterText, "[\r\n\t]+", " ")
        bereinigterText = Regex.Replace(bereinigterText, "\s{2,}", " ").Trim()

        ' Seite vor aktueller einfügen
        If seiteVorherEinfuegenAktiv AndAlso Not String.IsNullOrWhiteSpace(rtbOCR.Text) Then
            ' The flag is reset before anything else, so one request inserts exactly one page.
            seiteVorherEinfuegenAktiv = False
            ' Aktuelle Seite ermitteln, vor der die neue Seite eingefügt wird
            Dim aktSeite As Integer = ErmittleAktuelleSeite()
            ' With page starts 0, 5, 9, aktSeite 1 and three new sentences, insertSatzIdx is 5.
            ' The Insert makes the list 0, 5, 5, 9, and the loop shifts it to 0, 5, 8, 12.
            Dim insertSatzIdx As Integer = seitenStartSaetze(aktSeite)
            Dim neueSaetze As String() = ZerlegeSaetzeEinheitlich(bereinigterText)
            ' Saetze einfügen
            Dim saetzeListeNeu = New List(Of String)(saetze)
            ' satzSprachen and mlSatzAbschnitte are also indexed by sentence, so the loop below
            ' inserts at the same positions to keep them parallel to saetze.
            saetzeListeNeu.InsertRange(insertSatzIdx, neueSaetze)
            saetze = saetzeListeNeu.ToArray()
            ' The new page takes index aktSeite, and the former current page moves to aktSeite +
            ' 1.
            seitenStartSaetze.Insert(aktSeite, insertSatzIdx)
            ' Nachfolgende Seitenindizes verschieben
            For i As Integer = aktSeite + 1 To seitenStartSaetze.Count - 1
                seitenStartSaetze(i) += neueSaetze.Length
            Next
            ' Satzsprachen und ML-Abschnitte einfügen
            For i As Integer = 0 To neueSaetze.Length - 1
                satzSprachen.Insert(insertSatzIdx + i, erkannteSprache)
                ' Jeder Satz ist mit den Sprechabschnitten verknüpft
                mlSatzAbschnitte.Insert(insertSatzIdx + i, ErzeugeMLAbschnitte(neueSaetze(i), erkannteSprache))
            Next
            ' Metadaten aktualisieren
            seitenAnzahl += 1
            ' Cursor vor die neue Seite setzen
            aktuellerSatzIndex = insertSatzIdx
            wortIndexImSatz = 0
            ' RTB-OCR aus saetze neu aufbauen
            Dim neueSeitenTexte As New List(Of String)
            ' Each page's text is rebuilt from its sentence range. The last page runs to
            ' saetze.Length, and pages are separated by a blank line.
            For sIdx As Integer = 0 To seitenAnzahl - 1
                Dim vonSatz As Integer = seitenStartSaetze(sIdx)
                Dim bisSatz As Integer = If(sIdx < seitenAnzahl - 1, seitenStartSaetze(sIdx + 1), saetze.Length)
                neueSeitenTexte.Add(String.Join(" ", saetze.Skip(vonSatz).Take(bisSatz - vonSatz)))
            Next
            rtbOCR.Text = String.Join(Environment.NewLine & Environment.NewLine, neueSeitenTexte)
            ' Sprechabschnitte: neue Analyse für Text der eingefügten Seite anstatt bestehende Intervalle verschieben
            Dim offset As Integer = (Environment.NewLine & Environment.NewLine).Length
            ' Text der eingefügten Seite, für die neue Analyse
            Dim eingefuegterSeitenText As String = neueSeitenTexte(aktSeite)
            ' Startposition der eingefügten Seite
            Dim startNeueSeite As Integer = 0
            For k As Integer = 0 To aktSeite - 1
                ' Each preceding page adds its own length plus one separator to the start offset.
                startNeueSeite += neueSeitenTexte(k).Length + offset
            Next
            ' Verschiebung der nachfolgenden Seiten
            Dim startFolgeSeite As Integer = eingefuegterSeitenText.Length + offset
            ' Sprechabschnitte ab der Einfügeseite: Seitenindex, Satzindex und Startposition anpassen
            For Each absch As SprechAbschnitt In sprechAbschnitte
                ' Sections on the current page or later now lie after the inserted page, so their
                ' page, sentence and text position all move by the inserted amount.
                If absch.SeitenIndex >= aktSeite Then
                    absch.SeitenIndex += 1
                    absch.SatzIndex += neueSaetze.Length
                    absch.StartPosition += startFolgeSeite
                End If
            Next
            ' Sprechabschnitte für den eingefügten Text erzeugen
            sprechAbschnitte.AddRange(AnalysiereSprechAbschnitteFuerSeite(eingefuegterSeitenText, aktSeite, startNeueSeite, erkannteSprache, insertSatzIdx))
            ' bestehende und neue Sprechabschnitte nach StartPosition gemeinsam neu sortieren
            sprechAbschnitte = sprechAbschnitte.OrderBy(Function(a) a.StartPosition).ToList()
            ' These refreshes run only after text, sentences and sections agree again.
            UpdateSatzStartInRTB()
            AktualisiereSeitenAnzeige()
            AktualisiereArchivLesezeichen()
            WendeFarbSchemaAn()
            SageSystemMeldung(Systemtexte.MSG_PAGE_INSERTED.Replace("{page}", (aktSeite + 1).ToString()), True)
            Return
        End If

        If seiteAnfuegen AndAlso Not String.IsNullOrWhiteSpace(rtbOCR.Text) Then
            ' In reading mode the translation check is deferred, the cursor is not moved and only
            ' a sound is played.
            Dim notifyMode As Boolean = aktuellerModus = ProgrammModus.Vorlesemodus
            ' The new page index equals the page count before the increment further down.
            Dim neueSeitenIndex As Integer = seitenAnzahl
            ' The snapshot is taken before the new start entry is added, so the new page starts at
            ' the existing sentence count.
            Dim bestehendeSaetze As New List(Of String)(saetze)
            ' Seiten-Startposition aufzeichnen
            seitenStartSaetze.Add(bestehendeSaetze.Count)

            ' During ADF scanning the translation job is remembered for later instead of prompting
            ' per page.
            If rbScanner.Checked AndAlso IstADFModus() AndAlso isScanning Then
                MerkeUebersetzungsAuftrag(neueSeitenIndex, erkannteSprache, bereinigterText)
            ElseIf notifyMode Then
                ' The job is keyed by page index, so a second job for the same index overwrites
                ' the first.
                aufgeschobeneSeitenPruefungen(neueSeitenIndex) = New UebersetzungsAuftrag With {
                    .SeitenIndex = neueSeitenIndex,
                    .Sprache = erkannteSprache,
                    .Text = bereinigterText
                }
            Else
                aufgeschobeneSeitenPruefungen.Remove(neueSeitenIndex)

                Dim nurOCRText As String = bereinigterText
                ' Nothing discards the page, and removing the start entry added above returns
                ' seitenStartSaetze to one entry per counted page.
                bereinigterText = Await PruefeUebersetzungsAngebot(erkannteSprache, bereinigterText)
                If bereinigterText Is Nothing Then
                    If seitenStartSaetze.Count > 0 Then
                        seitenStartSaetze.RemoveAt(seitenStartSaetze.Count - 1)
                    End If
                    Return
                End If
                If bereinigterText <> nurOCRText Then
                    ' Changed text is treated as translated into the UI language, so the language
                    ' becomes its two-letter code in upper case.
                    erkannteSprache = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
                End If
            End If

            Dim neueSaetze As String() = ZerlegeSaetzeEinheitlich(bereinigterText)
            rtbOCR.AppendText(Environment.NewLine & Environment.NewLine & bereinigterText)
            ' The new text ends the box, so its start is the total length minus its own length,
            ' right after the separator.
            Dim neueAbschnittStart As Integer = rtbOCR.TextLength - bereinigterText.Length
            Dim kombinierteSaetze As New List(Of String)()
            kombinierteSaetze.AddRange(bestehendeSaetze)
            kombinierteSaetze.AddRange(neueSaetze)
            saetze = kombinierteSaetze.ToArray()
            ' Empty placeholders give satzSprachen one entry per sentence before the context
            ' update runs and before the loop below reads satzSprachen(i).
            For Each _s In neueSaetze : satzSprachen.Add("") : Next
            AktualisiereSatzSprachenMitKontext(erkannteSprache)
            ' Jeder Satz mit dem Sprechabschnitt verknüpft
            mlSatzAbschnitte.Clear()
            For i As Integer = 0 To saetze.Length - 1
                ' The ML sections are rebuilt for all sentences from the current satzSprachen, not
                ' only for the new ones.
                mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
            Next
            ' Sprechabschnitte für den angehängten Text erzeugen.
            Dim neueAbschnitte = AnalysiereSprechAbschnitteFuerSeite(bereinigterText, neueSeitenIndex, neueAbschnittStart, erkannteSprache, bestehendeSaetze.Count)
            ' The new sections start after all existing text, so they are appended without
            ' re-sorting.
            sprechAbschnitte.AddRange(neueAbschnitte)
            ' Aktuellen Satzindex auf Anfang der neuen Seite setzen (nicht im Vorlesemodus)
            If Not notifyMode Then
                ' The cursor moves to the first sentence of the new page, and any active speech
                ' section is dropped.
                aktuellerSatzIndex = bestehendeSaetze.Count
                wortIndexImSatz = 0
                aktuellerSprechAbschnittIndex = -1
                aktuellerSprechAbschnitt = Nothing
                sprechAbschnittAktiv = False
                UpdateSatzStartInRTB()
            End If
            ' The count is raised only after neueSeitenIndex has been used, and the message below
            ' then shows it as the 1-based number of the new page.
            seitenAnzahl += 1
            AktualisiereSeitenAnzeige()
            AktualisiereArchivLesezeichen()
            WendeFarbSchemaAn()
            If notifyMode Then
                SpieleNotifySound()
            Else
                SageSystemMeldung(Systemtexte.MSG_PAGE_APPENDED.Replace("{page}", seitenAnzahl.ToString()), False)
            End If
        Else
            ' Bestehende Prüfungsmarken auslöschen
            aufgeschobeneSeitenPruefungen.Clear()

            ' A superseded translation offer below restores the shown document and its archive file.
            Dim bisherigerText As String = rtbOCR.Text
            Dim bisherigeArchivDatei As String = aktuelleArchivDatei
            ' The replaced document is a new document, so no archive file is associated with it
            ' until one is set elsewhere.
            aktuelleArchivDatei = ""
            ' The OCR text is shown before the translation offer and is replaced again if that
            ' offer changes it.
            rtbOCR.Text = bereinigterText
            erkannteSpracheKuerzel = erkannteSprache
            If rbScanner.Checked AndAlso IstADFModus() AndAlso isScanning Then
                ' In ADF scanning the first page of a new document is queued as page 0.
                MerkeUebersetzungsAuftrag(0, erkannteSprache, bereinigterText)
            Else
                Dim nurOCRText As String = bereinigterText
                bereinigterText = Await PruefeUebersetzungsAngebot(erkannteSpracheKuerzel, bereinigterText)
                If bereinigterText Is Nothing Then
                    rtbOCR.Text = bisherigerText
                    aktuelleArchivDatei = bisherigeArchivDatei
                    Return
                End If
                rtbOCR.Text = bereinigterText
                If bereinigterText <> nurOCRText Then
                    erkannteSprache = lisaUICulture.TwoLetterISOLanguageName.ToUpper()
                    erkannteSpracheKuerzel = erkannteSprache
                End If
            End If

            saetze = ZerlegeSaetzeEinheitlich(bereinigterText)
            ' The document is reset to a single page whose first sentence is 0.
            seitenAnzahl = 1
            seitenStartSaetze.Clear()
            seitenStartSaetze.Add(0)
            AktualisiereSeitenAnzeige()
            AktualisiereSatzSprachenMitKontext(erkannteSprache)
            sprechAbschnitte.Clear()

            ' The whole text is analysed as page 0 from text position 0 and sentence 0.
            Dim erkannteAbschnitte As List(Of SprechAbschnitt) = AnalysiereSprechAbschnitteFuerSeite(bereinigterText, 0, 0, erkannteSprache, 0)
            sprechAbschnitte.AddRange(erkannteAbschnitte)
            ' Jeder Satz mit dem Sprechabschnitt verknüpft
            mlSatzAbschnitte.Clear()
            For i As Integer = 0 To saetze.Length - 1
                mlSatzAbschnitte.Add(ErzeugeMLAbschnitte(saetze(i), satzSprachen(i)))
            Next

            ResetNavigationsMarken()
            endScrollAktiv = False
            WendeFarbSchemaAn()
            ' A voice is selected first, and reading starts automatically only if an installed
            ' voice exists for that language. The timer is stopped in both cases.
            WaehleStimmeNachCulture(erkannteSpracheKuerzel)
            ' Prüfen, ob eine installierte Stimme schon vorhanden ist
            If PrüfeObStimmeInstalliert(erkannteSpracheKuerzel) Then
                tmrUebersetzung.Stop()
                StarteLesen()
            Else
                ' Keine passende Stimme installiert
                tmrUebersetzung.Stop()
                SageSystemMeldung(Systemtexte.MSG_VOICE_UNAVAILABLE, False)
            End If
        End If
    End Function

    ''' <summary>
    ''' The image is decoded with the given rotation applied on top of its EXIF orientation,
    ''' converted to sRGB and recognized. Any exception on the way yields Nothing, which the caller
    ''' treats as a failed rotation.
    ''' </summary>
    Private Async Function PerformOCRWithResult(path As String,
                                            rot As Windows.Graphics.Imaging.BitmapRotation,
                                            engine As Windows.Media.Ocr.OcrEngine) _
                  As System.Threading.Tasks.Task(Of Windows.Media.Ocr.OcrResult)
        Try
            ' 1) Datei aus dem Pfad holen
            Dim file As Windows.Storage.StorageFile =
            Await Windows.Storage.StorageFile.GetFileFromPathAsync(path)

            ' 2) Randomaccess-Stream öffnen, sicher disposen
            Using stream As Windows.Storage.Streams.IRandomAccessStream =
                  Await file.OpenAsync(Windows.Storage.FileAccessMode.Read)

                ' 3) BitmapDecoder erstellen
                Dim decoder = Await Windows.Graphics.Imaging.BitmapDecoder.CreateAsync(stream)

                ' 4) SoftwareBitmap mit Rotation auslesen
                Dim transform As New Windows.Graphics.Imaging.BitmapTransform With {
                    .Rotation = rot
                }
                ' The decoder's own pixel format is kept, and both the stream and the bitmap are
                ' disposed when recognition finishes.
                Using softwareBitmap = Await decoder.GetSoftwareBitmapAsync(
                    decoder.BitmapPixelFormat,
                    Windows.Graphics.Imaging.BitmapAlphaMode.Premultiplied,
                    transform,
                    Windows.Graphics.Imaging.ExifOrientationMode.RespectExifOrientation,
                    Windows.Graphics.Imaging.ColorManagementMode.ColorManageToSRgb)

                    ' 5) OCR durchführen und Result liefern
                    Return Await engine.RecognizeAsync(softwareBitmap)
                End Using
            End Using

        Catch
            ' Bei Fehlern einfach „Nichts erkannt“ zurückgeben
            Return Nothing
        End Try
    End Function

    Private Async Function AnalysiereScanSeite(datei As String) As Task(Of OCRSeitenErgebnis)
        ' OCR runs on a pool thread, because the worker blocks on each rotation's task and would
        ' otherwise block the UI thread.
        Return Await Task.Run(Function() AnalysiereScanSeite_inThread(datei))
    End Function

    ''' <summary>
    ''' Erkennt die Seite in allen vier Lagen und behält die Lage, deren Text am deutlichsten
    ''' einer Sprache zugeordnet wird. Eine Datei, die nicht gelesen werden kann, gibt Nothing.
    ''' </summary>
    Private Function AnalysiereScanSeite_inThread(datei As String) As OCRSeitenErgebnis
        Dim engine = Windows.Media.Ocr.OcrEngine.TryCreateFromUserProfileLanguages()
        Dim bestes As OCRSeitenErgebnis = Nothing
        ' Starting at -1 lets even a score of 0 win. The strict comparison keeps the earlier
        ' rotation on ties, so scores 12, 12, 30, 5 pick the 90-degree result.
        Dim besterScore As Integer = -1
        For Each rot In {Windows.Graphics.Imaging.BitmapRotation.None, Windows.Graphics.Imaging.BitmapRotation.Clockwise180Degrees,
                         Windows.Graphics.Imaging.BitmapRotation.Clockwise90Degrees, Windows.Graphics.Imaging.BitmapRotation.Clockwise270Degrees}
            ' .Result blocks this worker thread until the rotation's OCR finishes, so the
            ' rotations are tried one after another.
            Dim ergebnis = PerformOCRWithResult(datei, rot, engine).Result
            If ergebnis Is Nothing Then Continue For
            Dim score As Integer = BewerteSatzSprache(ergebnis.Text).BesterScore
            If score > besterScore Then
                besterScore = score
                bestes = New OCRSeitenErgebnis With {.Text = ergebnis.Text, .Rotation = rot}
            End If
        Next
        If bestes IsNot Nothing Then
            ' The language is determined once, only for the winning text, with the OCR engine's
            ' language tag passed along.
            bestes.Sprache = BestimmeSpracheUltraPräzise(bestes.Text, engine.RecognizerLanguage.LanguageTag)
        End If
        Return bestes
    End Function

#End Region

End Class
