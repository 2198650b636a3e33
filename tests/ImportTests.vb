Imports System.IO.Compression

''' <summary>J11 import of a text or Word file (the Word stand-in reads the .docx).</summary>
Public Class ImportTests

    ''' <summary>
    ''' Loads a plain text file and then a Word file built on the spot, checking the sentence split,
    ''' the detected language and the first sentence spoken for each.
    ''' </summary>
    <Fact>
    Public Sub TextUndWordDatei_WerdenGeladenUndVorgelesen()
        ' The fresh folder becomes the current directory, so the relative names brief.txt and
        ' letter.docx are written inside it.
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        File.WriteAllText("brief.txt", "Liebe Leserin, lieber Leser." & vbCrLf & "Heute ist ein schöner Tag, wir gehen im Park spazieren.")
        ' Both resources share one Using and are disposed in reverse order. The writer flushes
        ' into its entry before the archive writes its directory, so the file is complete before
        ' it is loaded.
        Using zip As New ZipArchive(File.Create("letter.docx"), ZipArchiveMode.Create),
              xml As New StreamWriter(zip.CreateEntry("word/document.xml").Open())
            ' The second paragraph is split over two runs, and xml:space keeps the trailing space
            ' of the first run. The runs must join as "walk in" with exactly one space.
            xml.Write("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
                      "<w:p><w:r><w:t>The weather is nice today.</w:t></w:r></w:p>" &
                      "<w:p><w:r><w:t xml:space=""preserve"">We are going for a walk </w:t></w:r><w:r><w:t>in the park with our children.</w:t></w:r></w:p>" &
                      "</w:body></w:document>")
        End Using
        Using f As New Form1(), log As New Sprachlog()
            Rufe(f, "Form1_Load", f, EventArgs.Empty)

            ' FangeMeldung returns "" when no message box appeared, so "" means the file was
            ' accepted.
            Assert.Equal("", FangeMeldung(Sub() Rufe(f, "LadeDateiInReader", Path.GetFullPath("brief.txt"))))
            Assert.Equal({"Liebe Leserin, lieber Leser.", "Heute ist ein schöner Tag, wir gehen im Park spazieren."}, CType(Feld(f, "saetze"), String()))
            Assert.Equal("DE", CStr(Feld(f, "erkannteSpracheKuerzel")).ToUpper())
            Assert.True(log.WarteAuf("] Liebe Leserin, lieber Leser."))

            Assert.Equal("", FangeMeldung(Sub() Rufe(f, "LadeDateiInReader", Path.GetFullPath("letter.docx"))))
            ' The two paragraphs appear in the text box joined by a single space.
            Assert.Equal("The weather is nice today. We are going for a walk in the park with our children.", CType(Feld(f, "rtbOCR"), RichTextBox).Text)
            Assert.Equal(2, CType(Feld(f, "saetze"), String()).Length)
            ' The second load must switch the language from DE to EN rather than keep the one
            ' found for the first file.
            Assert.Equal("EN", CStr(Feld(f, "erkannteSpracheKuerzel")).ToUpper())
            Assert.True(log.WarteAuf("] We are going for a walk in the park with our children."))
        End Using
    End Sub

    ''' <summary>
    ''' A .pdf file and a text file holding only whitespace are both refused with their own
    ''' messages.
    ''' </summary>
    <Fact>
    Public Sub FremdesFormatUndLeereDatei_WerdenMitMeldungAbgelehnt()
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        File.WriteAllText("bild.pdf", "%PDF-1.4")
        File.WriteAllText("leer.txt", " " & vbCrLf & vbTab & vbCrLf)
        Using f As New Form1()
            Rufe(f, "Form1_Load", f, EventArgs.Empty)
            Assert.Equal(Systemtexte.MSG_UNSUPPORTED_FILE_FORMAT, FangeMeldung(Sub() Rufe(f, "LadeDateiInReader", Path.GetFullPath("bild.pdf"))))
            Assert.Equal(Systemtexte.MSG_NO_READABLE_TEXT, FangeMeldung(Sub() Rufe(f, "LadeDateiInReader", Path.GetFullPath("leer.txt"))))
            ' Neither refused file left any text in the box.
            Assert.Equal("", CType(Feld(f, "rtbOCR"), RichTextBox).Text)
        End Using
    End Sub

End Class
