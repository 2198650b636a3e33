' Scanned and camera pages are turned into OCR text here. A background loop wakes on
' adfQueueSignal, takes one job from adfScanQueue under a lock, runs OCR, deletes the source file
' and collapses whitespace in the text. Each kept page is stored in adfSeiten, shown in rtbOCR and
' inserted, and reading starts after the first one. The loop ends when the queue is empty and
' adfScanAbgeschlossen is set, and then it clears adfOcrAktiv. Camera images go through
' VerarbeiteScanSeite instead.
Imports Microsoft.Web.WebView2.Core
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Speech.Synthesis
Imports System.Text.RegularExpressions
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Win32
Imports OpenCvSharp
Imports OpenCvSharp.Extensions
Imports Windows.Globalization
Imports Windows.Graphics.Imaging
Imports Windows.Media.Ocr
Imports Windows.Storage
Imports Windows.Storage.Streams
Imports System.Management
Imports System.Net.Mail
Imports Windows.Media.SpeechRecognition
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Windows.Forms.DataFormats

Partial Public Class Form1

    ''' <summary>
    ''' Verarbeitet die ADF-Scan-Queue: Dateien werden nacheinander per OCR erkannt
    ''' und als ADF-Seiten eingefügt.
    ''' </summary>
    Private Async Function VerarbeiteADFScanQueueAsync() As Task
        Try
            ' Each wake-up takes at most one job from the queue.
            While True
                ' Auf Signal warten
                Await adfQueueSignal.WaitAsync()

                ' Nächsten Auftrag aus der Queue holen
                Dim auftrag As ADFScanAuftrag = Nothing
                SyncLock adfScanQueue
                    If adfScanQueue.Count > 0 Then
                        auftrag = adfScanQueue.Dequeue()
                    End If
                End SyncLock

                ' An empty queue ends the loop only after adfScanAbgeschlossen is set; otherwise
                ' it waits for the next signal.
                If auftrag Is Nothing Then
                    ' Queue leer - beenden wenn Sitzung abgeschlossen
                    If adfScanAbgeschlossen Then Exit While
                    Continue While
                End If

                ' OCR durchführen
                Dim ergebnis As OCRSeitenErgebnis = Await AnalysiereScanSeite(auftrag.Datei)

                ' A failed delete is ignored, so one locked file does not stop the queue.
                Try
                    If File.Exists(auftrag.Datei) Then File.Delete(auftrag.Datei)
                Catch
                End Try

                ' Pages with no OCR result are skipped and not counted, so adfGeladeneSeiten
                ' counts only the pages that are kept.
                If ergebnis Is Nothing Then Continue While

                ' Example: "Hallo\r\n  Welt\t" becomes "Hallo   Welt " here, then "Hallo Welt " on
                ' the next line, then "Hallo Welt" after Trim.
                Dim seitenText As String = Regex.Replace(ergebnis.Text, "[\r\n\t]+", " ")
                seitenText = Regex.Replace(seitenText, "\s{2,}", " ").Trim()
                If String.IsNullOrWhiteSpace(seitenText) Then Continue While

                adfSeiten.Add(New ADFSeite With {.Index = auftrag.Index, .Text = seitenText, .Sprache = ergebnis.Sprache, .Rotation = ergebnis.Rotation})

                ' The first kept page replaces the box text, and later pages follow a blank line.
                If adfGeladeneSeiten = 0 Then
                    rtbOCR.Text = seitenText
                Else
                    rtbOCR.AppendText(Environment.NewLine & Environment.NewLine & seitenText)
                End If

                FuegeFinalisierteADFSeiteEin(seitenText, ergebnis.Sprache)
                ' Reading starts with the first page; later pages are appended while it reads.
                If adfGeladeneSeiten = 0 Then StarteLesen()
                adfGeladeneSeiten += 1
            End While
        Finally
            ' This runs even if OCR throws.
            adfOcrAktiv = False
        End Try
    End Function

    ''' <summary>
    ''' Verarbeitet ein Kamerabild wie einen Scan und fügt die OCR-Seite ein.
    ''' </summary>
    Public Async Sub VerarbeiteKameraBild(datei As String, seiteAnfuegen As Boolean)
        ' As an Async Sub it cannot be awaited by the caller. The image file is deleted only after
        ' the scan step finishes.
        Await VerarbeiteScanSeite(datei, seiteAnfuegen)
        Try
            If File.Exists(datei) Then File.Delete(datei)
        Catch
        End Try
    End Sub



    Private Enum ProgrammModus
        Wartemodus
        Vorlesemodus
        Stoppmodus
        Systemmodus
        Archivmodus
    End Enum

    Private Enum FarbSchema As Integer
        Weiss = 0
        Gelb = 1
        Gruen = 2
        Hellblau = 3
        Rot = 4
        Dunkelblau = 5
    End Enum

End Class
