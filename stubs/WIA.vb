' Stand-in for the WIA scanner (Windows Image Acquisition, a device). The pages are the image files
' of the folder named by the environment variable LISA6_SCANNER, taken one per transfer in name
' order, from the glass or the feeder alike; another folder is another stack of paper. Without the folder there is no device; when no page
' is left the feeder is empty. The errors are the COMExceptions that WIA raises for these cases.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WIA

    <ProgId("WIA.CommonDialog")>
    Public Class CommonDialog

        Private Const WIA_ERROR_PAPER_EMPTY As Integer = &H80210003
        Private Const WIA_S_NO_DEVICE_AVAILABLE As Integer = &H80210015

        ' Pages already taken from each folder, shared by every dialog of the program.
        Private Shared ReadOnly genommen As New Dictionary(Of String, Integer)

        Public Function ShowSelectDevice(deviceType As Integer, alwaysSelectDevice As Boolean, cancelError As Boolean) As Device
            Dim ordner = Environment.GetEnvironmentVariable("LISA6_SCANNER")
            If String.IsNullOrEmpty(ordner) OrElse Not Directory.Exists(ordner) Then
                Throw New COMException("Kein Scanner verfügbar.", WIA_S_NO_DEVICE_AVAILABLE)
            End If
            Return New Device(ordner)
        End Function

        Public Function ShowTransfer(item As Item, formatID As String, cancelError As Boolean) As ImageFile
            Dim seiten = Directory.GetFiles(item.Ordner).
                Where(Function(d) {".jpg", ".jpeg", ".png", ".bmp", ".tif", ".tiff", ".gif"}.Contains(Path.GetExtension(d).ToLowerInvariant())).
                OrderBy(Function(d) d, StringComparer.Ordinal).ToList()
            SyncLock genommen
                Dim naechste As Integer = If(genommen.ContainsKey(item.Ordner), genommen(item.Ordner), 0)
                If naechste >= seiten.Count Then Throw New COMException("Kein Papier im Scanner.", WIA_ERROR_PAPER_EMPTY)
                genommen(item.Ordner) = naechste + 1
                Return New ImageFile(seiten(naechste))
            End SyncLock
        End Function

    End Class

    Public Class Device
        Public ReadOnly Property Properties As New Properties()
        Public ReadOnly Property Items As Items

        Friend Sub New(ordner As String)
            Items = New Items(New Item With {.Ordner = ordner})
        End Sub
    End Class

    Public Class Properties
        Private ReadOnly werte As New Dictionary(Of String, [Property])

        Default Public ReadOnly Property Item(name As String) As [Property]
            Get
                If Not werte.ContainsKey(name) Then werte(name) = New [Property]()
                Return werte(name)
            End Get
        End Property
    End Class

    Public Class [Property]
        Public Property Value As Object
    End Class

    Public Class Items
        Private ReadOnly eintraege As Item()

        Friend Sub New(ParamArray eintraege As Item())
            Me.eintraege = eintraege
        End Sub

        ' WIA counts from 1.
        Default Public ReadOnly Property Item(index As Integer) As Item
            Get
                Return eintraege(index - 1)
            End Get
        End Property
    End Class

    Public Class Item
        Friend Property Ordner As String
    End Class

    Public Class ImageFile
        Private ReadOnly quelle As String

        Friend Sub New(quelle As String)
            Me.quelle = quelle
        End Sub

        Public Sub SaveFile(datei As String)
            Using bild = Image.FromFile(quelle)
                bild.Save(datei, ImageFormat.Jpeg)
            End Using
        End Sub
    End Class

End Namespace
