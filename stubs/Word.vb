' Stand-in for Microsoft Word (a host program, driven by late binding through the ProgId
' "Word.Application"). Documents.Open reads the file's text as Word's Content.Text gives it, each
' paragraph ended by a carriage return: a .docx from the paragraphs of word/document.xml, a .doc
' from what Debian's catdoc prints.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Word

    <ProgId("Word.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As New Documents()

        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Public Function Open(FileName As Object, Optional [ReadOnly] As Object = False) As Document
            Dim datei = CStr(FileName)
            If Not File.Exists(datei) Then Throw New COMException("Die Datei wurde nicht gefunden: " & datei)
            Return New Document(New Range(If(Path.GetExtension(datei).ToLowerInvariant() = ".docx", LeseDocx(datei), LeseDoc(datei))))
        End Function

        ' A paragraph's text is that of its runs: w:t, a tab for w:tab, Word's line break
        ' (Chr(11)) for w:br and w:cr. Text boxes are no part of the content, as in Word.
        Private Shared Function LeseDocx(datei As String) As String
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim xml As XDocument
            Using zip = ZipFile.OpenRead(datei), strom = zip.GetEntry("word/document.xml").Open()
                xml = XDocument.Load(strom)
            End Using
            Return String.Concat(xml.Descendants(w + "p").Where(Function(p) Not p.Ancestors(w + "txbxContent").Any()).Select(
                Function(p) String.Concat(p.Descendants().
                    Where(Function(e) e.Ancestors(w + "p").First() Is p).
                    Select(Function(e) If(e.Name = w + "t", e.Value,
                                          If(e.Name = w + "tab", vbTab,
                                          If(e.Name = w + "br" OrElse e.Name = w + "cr", ChrW(11), ""))))) & vbCr))
        End Function

        ' catdoc prints one paragraph a line (-w: no wrapping), in UTF-8 (-d utf-8).
        Private Shared Function LeseDoc(datei As String) As String
            Return Ausgabe("catdoc", "-w -d utf-8 """ & datei & """").Replace(vbLf, vbCr)
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Content As Range

        Friend Sub New(inhalt As Range)
            Content = inhalt
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Range
        Public ReadOnly Property Text As String

        Friend Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

End Namespace
