Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' J3 to J7: pages drawn at run time are fed through the scanner stand-in (LISA6_SCANNER) into
''' the program's own scan flow.
''' </summary>
Public Class ScanTests

    ''' <summary>
    ''' Three page texts: German, English, and German printed upside down.
    ''' </summary>
    Private Const Seite1 As String = "Der Hund läuft über die Wiese. Er ist sehr glücklich und froh."
    Private Const Seite2 As String = "The weather is nice today. We are going to the park with our friends."
    Private Const Seite3 As String = "Das ist die dritte Seite und sie steht auf dem Kopf. Wir lesen sie trotzdem richtig."

    ''' <summary>A scanner folder with one drawn page per text; "" gives a blank page.</summary>
    Private Shared Sub LegeSeitenEin(ParamArray texte As String())
        ' An absolute path keeps the environment variable valid whatever the current directory is
        ' later.
        Dim ordner = Path.GetFullPath("scanner")
        Directory.CreateDirectory(ordner)
        For i = 0 To texte.Length - 1
            ' Each page is a white 1600 by 900 image with 28-point sans-serif text wrapped inside
            ' a margin rectangle.
            Using bild As New Bitmap(1600, 900), g = Graphics.FromImage(bild), schrift As New Font(FontFamily.GenericSansSerif, 28)
                g.Clear(Color.White)
                g.DrawString(texte(i), schrift, Brushes.Black, New RectangleF(60, 100, 1480, 700))
                ' the third page lies upside down on the glass
                If i = 2 Then bild.RotateFlip(RotateFlipType.Rotate180FlipNone)
                ' Files are named 1.jpg, 2.jpg and so on in page order. With no texts, the folder
                ' is left empty.
                bild.Save(Path.Combine(ordner, $"{i + 1}.jpg"), ImageFormat.Jpeg)
            End Using
        Next
        ' The variable is process-wide and stays set until the next call of this helper replaces
        ' it.
        Environment.SetEnvironmentVariable("LISA6_SCANNER", ordner)
    End Sub

    Private Shared Function NeuesProgramm() As Form1
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        ' With the feeder off, one scan takes only one page unless cbADF is checked.
        Einstellung("myADF", False)
        Dim f As New Form1()
        Rufe(f, "Form1_Load", f, EventArgs.Empty)
        Return f
    End Function

    Private Shared Function Text(f As Form1) As String
        Return CType(Feld(f, "rtbOCR"), RichTextBox).Text
    End Function

    Private Shared Function SeitenStarts(f As Form1) As Integer()
        Return CType(Feld(f, "seitenStartSaetze"), List(Of Integer)).ToArray()
    End Function

    <Fact>
    Public Sub Scan_ErkenntSeite_UndLiestVor()
        Using f = NeuesProgramm(), log As New Sprachlog()
            LegeSeitenEin(Seite1)
            ' The scan's Task is awaited while the UI keeps being pumped.
            RufeUndWarte(f, "StarteOcrProzess", False)

            Assert.Equal(Seite1, Text(f))
            Assert.Equal({"Der Hund läuft über die Wiese.", "Er ist sehr glücklich und froh."}, CType(Feld(f, "saetze"), String()))
            ' One page, starting at sentence 0.
            Assert.Equal({0}, SeitenStarts(f))
            Assert.True(log.WarteAuf("] Der Hund läuft über die Wiese."))
            ' Nothing is left in the Scans folder after recognition.
            Assert.Empty(Directory.GetFiles("C:\LISA6\Scans"))
        End Using
    End Sub

    <Fact>
    Public Sub Einzug_ErkenntJedeSeiteEinmal_UndLiestAbSeiteEins()
        Using f = NeuesProgramm(), log As New Sprachlog()
            LegeSeitenEin(Seite1, Seite2, Seite3)
            ' Checking the feeder box makes one call take all three pages.
            CType(Feld(f, "cbADF"), CheckBox).Checked = True
            RufeUndWarte(f, "StarteOcrProzess", False)
            ' Waits up to 120 seconds for the feeder run to finish.
            Assert.True(Warte(Function() Not CBool(Feld(f, "adfOcrAktiv")), 120))

            ' Pages are joined by a blank line. CRLF is normalised to LF before comparing.
            Assert.Equal(Seite1 & vbLf & vbLf & Seite2 & vbLf & vbLf & Seite3, Text(f).Replace(vbCrLf, vbLf))
            ' Worked: each page has two sentences, so the pages start at 0, 2 and 4, for six
            ' sentences in all.
            Assert.Equal({0, 2, 4}, SeitenStarts(f))
            Assert.Equal(6, CType(Feld(f, "saetze"), String()).Length)
            ' reading started with page 1 and goes on to the end of the last page
            Assert.True(Warte(Function() Eigenschaft(Feld(f, "lbMode"), "Text").Equals(Systemtexte.STATUS_END), 60))
            Assert.Contains("] Wir lesen sie trotzdem richtig.", log.Text)
            ' The first line of page 1 must appear in the log at or before the first line of page
            ' 2.
            Assert.InRange(log.Text.IndexOf("] Der Hund läuft"), 0, log.Text.IndexOf("] The weather"))
            ' The last page taken by the feeder carries a 180-degree rotation, matching the
            ' upside-down drawing.
            Assert.Equal(Windows.Graphics.Imaging.BitmapRotation.Clockwise180Degrees, CType(Feld(f, "adfSeiten"), IEnumerable).Cast(Of Object)().Select(Function(s) Eigenschaft(s, "Rotation")).Last())
        End Using
    End Sub

    <Fact>
    Public Sub Anfuegen_Einfuegen_Loeschen_HaltenSeitenUndSaetzeInOrdnung()
        Using f = NeuesProgramm(), log As New Sprachlog()
            LegeSeitenEin(Seite1, Seite2, Seite3)
            ' With the feeder off, the first scan takes only page 1 and reads it to the end.
            RufeUndWarte(f, "StarteOcrProzess", False)
            Assert.True(Warte(Function() Eigenschaft(Feld(f, "lbMode"), "Text").Equals(Systemtexte.STATUS_END)))

            ' keypad +: page 2 is appended behind page 1, the cursor on its start
            RufeUndWarte(f, "StarteOcrProzess", True)
            Assert.Equal({0, 2}, SeitenStarts(f))
            ' The cursor sits on sentence 2, the first sentence of the appended page.
            Assert.Equal(2, CInt(Feld(f, "aktuellerSatzIndex")))
            Assert.True(log.WarteAuf(Systemtexte.MSG_PAGE_APPENDED.Replace("{page}", "2")))

            ' keypad -: page 3, upside down, goes in front of the current page 2
            SetzeFeld(f, "seiteVorherEinfuegenAktiv", True)
            RufeUndWarte(f, "StarteOcrProzess", True)
            ' Worked: page 3 goes before page 2, giving the order 1, 3, 2 with starts 0, 2 and 4.
            ' The language list keeps one entry per sentence, six in all.
            Assert.Equal(Seite1 & vbLf & vbLf & Seite3 & vbLf & vbLf & Seite2, Text(f).Replace(vbCrLf, vbLf))
            Assert.Equal({0, 2, 4}, SeitenStarts(f))
            Assert.Equal(3, CInt(Feld(f, "seitenAnzahl")))
            Assert.Equal(6, CType(Feld(f, "satzSprachen"), List(Of String)).Count)

            ' keypad 9 tells that the last page lay upside down
            Rufe(f, "SageBlattlageAn")
            Assert.True(log.WarteAuf(Systemtexte.MSG_ORIENTATION_UPSIDE_DOWN))

            ' Delete: the current page (the inserted one) goes
            Rufe(f, "LoescheAktuelleSeite")
            ' The current page was the inserted one, so removing it leaves pages 1 and 2. Their
            ' starts shift back to 0 and 2.
            Assert.Equal(Seite1 & vbLf & vbLf & Seite2, Text(f).Replace(vbCrLf, vbLf))
            Assert.Equal({0, 2}, SeitenStarts(f))
            Assert.Equal(2, CInt(Feld(f, "seitenAnzahl")))
        End Using
    End Sub

    <Fact>
    Public Sub Scan_AbgeloestesUebersetzungsangebot_LaesstDokumentStehen()
        Using f = NeuesProgramm()
            LegeSeitenEin(Seite1, Seite2)
            ' The first scan takes page 1 only.
            RufeUndWarte(f, "StarteOcrProzess", False)
            ' a proxy on this machine that never answers keeps the internet check of the English page open
            Dim stumm As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            stumm.Start()
            ' Saved so that Finally restores it, even when an assertion fails.
            Dim proxyVorher = Environment.GetEnvironmentVariable("https_proxy")
            Environment.SetEnvironmentVariable("https_proxy", "http://127.0.0.1:" & CType(stumm.LocalEndpoint, Net.IPEndPoint).Port)
            Try
                ' This second scan takes the English page 2. Its Task is kept and not awaited
                ' here.
                Dim aufgabe = CType(Rufe(f, "StarteOcrProzess", False), Threading.Tasks.Task)
                ' Page 2 is shown while its translation offer is still pending.
                Assert.True(Warte(Function() Text(f) = Seite2, 60))
                ' Home (archive) supersedes the offer: the document shown stays page 1
                Rufe(f, "ProcessCmdKey", New Message(), Keys.Home)
                Assert.True(Warte(Function() aufgabe.IsCompleted))
                ' After the offer is superseded the task completes, and the text and its two
                ' sentences are those of page 1.
                Assert.Equal(Seite1, Text(f))
                Assert.Equal(2, CType(Feld(f, "saetze"), String()).Length)
            Finally
                Environment.SetEnvironmentVariable("https_proxy", proxyVorher)
                stumm.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LeererScanner_UndLeereSeite_AendernNichts()
        Using f = NeuesProgramm(), log As New Sprachlog()
            ' An empty scanner folder yields no page and no text.
            LegeSeitenEin()
            RufeUndWarte(f, "StarteOcrProzess", False)
            Assert.Equal("", Text(f))
            Assert.Equal(0, CInt(Feld(f, "seitenAnzahl")))

            ' A blank white page: no text appears, and the "no text recognised" message is spoken.
            LegeSeitenEin("")
            RufeUndWarte(f, "StarteOcrProzess", False)
            Assert.Equal("", Text(f))
            Assert.True(log.WarteAuf(Systemtexte.MSG_NO_TEXT_RECOGNIZED))
        End Using
    End Sub

End Class
