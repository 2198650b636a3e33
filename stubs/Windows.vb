' Stands in for WinRT's Windows.* APIs (Windows only): Windows.Storage, Windows.Graphics.Imaging,
' Windows.Globalization and Windows.Media.Ocr, with OCR done by Debian's tesseract.
' Only the members LISA6 calls are here; Task-returning members replace WinRT's async operations.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Windows.Globalization
Imports Windows.Graphics.Imaging
Imports Windows.Storage.Streams

Namespace Windows.Storage

    Public Enum FileAccessMode
        Read
    End Enum

    Public NotInheritable Class StorageFile
        Private ReadOnly pfad As String

        Private Sub New(pfad As String)
            Me.pfad = pfad
        End Sub

        ''' <summary>Fails with FileNotFoundException when the file does not exist.</summary>
        Public Shared Function GetFileFromPathAsync(path As String) As Task(Of StorageFile)
            Return Task.Run(Function()
                                If Not File.Exists(path) Then Throw New FileNotFoundException("File not found.", path)
                                Return New StorageFile(Global.System.IO.Path.GetFullPath(path))
                            End Function)
        End Function

        ''' <summary>Reads the whole file, so it is not kept open or locked afterwards.</summary>
        Public Function OpenAsync(accessMode As FileAccessMode) As Task(Of IRandomAccessStream)
            Return Task.Run(Function() CType(New SpeicherStream(File.ReadAllBytes(pfad)), IRandomAccessStream))
        End Function
    End Class

End Namespace

Namespace Windows.Storage.Streams

    Public Interface IRandomAccessStream
        Inherits IDisposable
    End Interface

    Friend NotInheritable Class SpeicherStream
        Implements IRandomAccessStream

        Friend Property Daten As Byte()

        Friend Sub New(daten As Byte())
            Me.Daten = daten
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Daten = Nothing
        End Sub
    End Class

End Namespace

Namespace Windows.Graphics.Imaging

    Public Enum BitmapRotation
        None = 0
        Clockwise90Degrees = 1
        Clockwise180Degrees = 2
        Clockwise270Degrees = 3
    End Enum

    Public Enum BitmapPixelFormat
        Unknown = 0
        Bgra8 = 87
    End Enum

    ''' <summary>Has no effect: the pixels of a page scan are opaque.</summary>
    Public Enum BitmapAlphaMode
        Premultiplied
    End Enum

    Public Enum ExifOrientationMode
        RespectExifOrientation
    End Enum

    ''' <summary>Has no effect: System.Drawing decodes to sRGB.</summary>
    Public Enum ColorManagementMode
        ColorManageToSRgb
    End Enum

    Public NotInheritable Class BitmapTransform
        Public Property Rotation As BitmapRotation = BitmapRotation.None
    End Class

    ''' <summary>Holds the decoded and rotated image as a 32-bit System.Drawing.Bitmap.</summary>
    Public NotInheritable Class SoftwareBitmap
        Implements IDisposable

        Friend ReadOnly Property Bild As Bitmap

        Friend Sub New(bild As Bitmap)
            Me.Bild = bild
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Bild.Dispose()
        End Sub
    End Class

    Public NotInheritable Class BitmapDecoder
        Private ReadOnly daten As Byte()
        Private ReadOnly exifDrehung As RotateFlipType

        Private Sub New(daten As Byte(), exifDrehung As RotateFlipType)
            Me.daten = daten
            Me.exifDrehung = exifDrehung
        End Sub

        ''' <summary>Always Bgra8: every image is decoded to 32 bits per pixel.</summary>
        Public ReadOnly Property BitmapPixelFormat As BitmapPixelFormat = BitmapPixelFormat.Bgra8

        ''' <summary>Fails (ArgumentException) when the data is not an image System.Drawing can read.</summary>
        Public Shared Function CreateAsync(stream As IRandomAccessStream) As Task(Of BitmapDecoder)
            Dim daten = DirectCast(stream, SpeicherStream).Daten
            If daten Is Nothing Then Throw New ObjectDisposedException(NameOf(stream))
            Return Task.Run(Function()
                                Using ms As New MemoryStream(daten), bild = Image.FromStream(ms) ' only checks that it is an image
                                    Return New BitmapDecoder(daten, LeseExifDrehung(daten))
                                End Using
                            End Function)
        End Function

        ''' <summary>Decodes the image, turns it upright by its EXIF orientation, then applies transform.Rotation.</summary>
        Public Function GetSoftwareBitmapAsync(pixelFormat As BitmapPixelFormat, alphaMode As BitmapAlphaMode,
                                               transform As BitmapTransform, exifOrientationMode As ExifOrientationMode,
                                               colorManagementMode As ColorManagementMode) As Task(Of SoftwareBitmap)
            Dim drehung = If(transform Is Nothing, BitmapRotation.None, transform.Rotation)
            Return Task.Run(Function()
                                Using ms As New MemoryStream(daten), quelle = Image.FromStream(ms)
                                    Dim bild As New Bitmap(quelle.Width, quelle.Height, Global.System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                                    If quelle.HorizontalResolution > 0 AndAlso quelle.VerticalResolution > 0 Then bild.SetResolution(quelle.HorizontalResolution, quelle.VerticalResolution)
                                    Using g = Global.System.Drawing.Graphics.FromImage(bild)
                                        g.DrawImage(quelle, 0, 0, quelle.Width, quelle.Height)
                                    End Using
                                    bild.RotateFlip(exifDrehung)
                                    Select Case drehung
                                        Case BitmapRotation.Clockwise90Degrees : bild.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                        Case BitmapRotation.Clockwise180Degrees : bild.RotateFlip(RotateFlipType.Rotate180FlipNone)
                                        Case BitmapRotation.Clockwise270Degrees : bild.RotateFlip(RotateFlipType.Rotate270FlipNone)
                                    End Select
                                    Return New SoftwareBitmap(bild)
                                End Using
                            End Function)
        End Function

        ' The turn/flip that makes the image upright by its EXIF orientation (tag 0x0112, 1..8). Read
        ' from the JPEG bytes, since System.Drawing under Mono gives no EXIF for images from a stream.
        Private Shared Function LeseExifDrehung(d As Byte()) As RotateFlipType
            Select Case JpegExifOrientierung(d)
                Case 2 : Return RotateFlipType.RotateNoneFlipX
                Case 3 : Return RotateFlipType.Rotate180FlipNone
                Case 4 : Return RotateFlipType.RotateNoneFlipY
                Case 5 : Return RotateFlipType.Rotate90FlipX
                Case 6 : Return RotateFlipType.Rotate90FlipNone
                Case 7 : Return RotateFlipType.Rotate270FlipX
                Case 8 : Return RotateFlipType.Rotate270FlipNone
                Case Else : Return RotateFlipType.RotateNoneFlipNone
            End Select
        End Function

        ' Walks the JPEG segments to the APP1 "Exif" block and its first IFD; 1 (upright) when absent.
        Private Shared Function JpegExifOrientierung(d As Byte()) As Integer
            If d.Length < 4 OrElse d(0) <> &HFF OrElse d(1) <> &HD8 Then Return 1
            Dim i = 2
            While i + 4 <= d.Length AndAlso d(i) = &HFF AndAlso d(i + 1) <> &HDA
                Dim ende = i + 2 + CInt(d(i + 2)) * 256 + d(i + 3)
                If d(i + 1) = &HE1 AndAlso ende <= d.Length AndAlso ende - i >= 18 AndAlso Encoding.ASCII.GetString(d, i + 4, 6) = "Exif" & vbNullChar & vbNullChar Then
                    Dim t = i + 10, intel = d(t) = &H49
                    Dim zahl = Function(o As Integer, n As Integer) As Integer
                                   Dim w = 0
                                   For k = 0 To n - 1
                                       w = w Or CInt(d(t + o + k)) << (8 * If(intel, k, n - 1 - k))
                                   Next
                                   Return w
                               End Function
                    Dim ifd = zahl(4, 4)
                    If ifd < 8 OrElse t + ifd + 2 > ende Then Return 1
                    For e = 0 To zahl(ifd, 2) - 1
                        Dim o = ifd + 2 + 12 * e
                        If t + o + 12 > ende Then Exit For
                        If zahl(o, 2) = &H112 Then Return zahl(o + 8, 2)
                    Next
                    Return 1
                End If
                i = ende
            End While
            Return 1
        End Function
    End Class

End Namespace

Namespace Windows.Globalization

    Public NotInheritable Class Language
        Friend Sub New(languageTag As String)
            Me.LanguageTag = languageTag
        End Sub

        ''' <summary>BCP-47 tag, e.g. "de-DE".</summary>
        Public ReadOnly Property LanguageTag As String
    End Class

End Namespace

Namespace Windows.Media.Ocr

    Public NotInheritable Class OcrResult
        Friend Sub New(text As String)
            Me.Text = text
        End Sub

        ''' <summary>The recognised lines joined with single spaces; "" for a page without text.</summary>
        Public ReadOnly Property Text As String
    End Class

    Public NotInheritable Class OcrEngine
        Private ReadOnly tessSprache As String

        Private Sub New(sprache As Language, tessSprache As String)
            RecognizerLanguage = sprache
            Me.tessSprache = tessSprache
        End Sub

        Public ReadOnly Property RecognizerLanguage As Language

        ''' <summary>
        ''' Engine for CultureInfo.CurrentUICulture, e.g. "de-DE" with tesseract's "deu". When tesseract
        ''' lacks that language, English ("en-US", "eng") is used; Nothing when tesseract is unusable.
        ''' </summary>
        Public Shared Function TryCreateFromUserProfileLanguages() As OcrEngine
            Dim kultur = CultureInfo.CurrentUICulture
            Dim installiert = InstallierteSprachen()
            Dim code = kultur.ThreeLetterISOLanguageName
            If kultur.Name <> "" AndAlso installiert.Contains(code) Then Return New OcrEngine(New Language(kultur.Name), code)
            If installiert.Contains("eng") Then Return New OcrEngine(New Language("en-US"), "eng")
            Return Nothing
        End Function

        ''' <summary>Runs tesseract on a thread-pool thread; fails with InvalidOperationException when tesseract does.</summary>
        Public Function RecognizeAsync(bitmap As SoftwareBitmap) As Task(Of OcrResult)
            Return Task.Run(Function()
                                Dim png = Path.Combine(Path.GetTempPath(), "lisa-ocr-" & Guid.NewGuid().ToString("N") & ".png")
                                Try
                                    bitmap.Bild.Save(png, ImageFormat.Png)
                                    Dim erkannt = Ausgabe("tesseract", """" & png & """ stdout -l " & tessSprache)
                                    Dim zeilen = erkannt.Split({ChrW(10), ChrW(13), ChrW(12)}, StringSplitOptions.RemoveEmptyEntries)
                                    Return New OcrResult(String.Join(" ", zeilen.Select(Function(z) z.Trim()).Where(Function(z) z <> "")))
                                Finally
                                    Try
                                        File.Delete(png)
                                    Catch
                                    End Try
                                End Try
                            End Function)
        End Function

        ' Codes from "tesseract --list-langs" (first line is a heading); empty when tesseract cannot run.
        Private Shared Function InstallierteSprachen() As HashSet(Of String)
            Try
                Return New HashSet(Of String)(Ausgabe("tesseract", "--list-langs").Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(z) z.Trim()))
            Catch
                Return New HashSet(Of String)()
            End Try
        End Function
    End Class

End Namespace
