' Shows a live webcam feed in a preview window and, on Enter or once live OCR is switched on,
' saves the shown frame as a JPEG and passes its path to the owning Form1. Loading opens the
' camera at the saved index and starts a 40 ms timer. Each tick reads a frame, turns it into a
' Bitmap scaled to fill the picture box, and swaps it in. Up and Down cycle through camera indices
' 0 to 9. Holding left Ctrl hides the window, and closing frees the camera and the last frame.
Imports System.IO
Imports OpenCvSharp

Public Class CamPreview

    ''' <summary>
    ''' Load, the key handlers, the timer and the close handler all share this field; each stops the
    ''' timer before releasing the camera, so no tick reads from a released device.
    ''' </summary>
    Private camera As VideoCapture
    ''' <summary>
    ''' Up and Down write the index back to the setting only after a camera at that index has
    ''' opened.
    ''' </summary>
    Private cameraIndex As Integer = My.Settings.myCameraIndex
    ''' <summary>
    ''' 40 ms gives about 25 preview frames per second.
    ''' </summary>
    Private WithEvents tmrCamera As New Timer With {.Interval = 40}
    ''' <summary>
    ''' Passed unchanged to the owner with each captured image.
    ''' </summary>
    Public SeiteAnfuegen As Boolean = False
    Private liveOcrAktiv As Boolean = False


    ' ======================================================================
    ' Einstellungen
    ' ======================================================================

    Private Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
        ' While the key is physically held down, the high bit (&H8000) of the result is set; the
        ' timer tests that bit for left Ctrl.
        Return User32.GetAsyncKeyState(vKey)
    End Function

    ' ======================================================================
    ' Ereignisse
    ' ======================================================================

    Private Sub CamPreview_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        KeyPreview = True
        StartPosition = FormStartPosition.Manual

        ' If no form named "Form1" is open, the window keeps its current Location, because
        ' StartPosition is Manual.
        Dim form1 As Form = Application.OpenForms("Form1")

        If Not form1 Is Nothing Then
            Me.Left = form1.Left + (form1.Width - Me.Width) \ 2
            Me.Top = form1.Top + (form1.Height - Me.Height) \ 2
        End If

        pbCameraPreview.Visible = True
        pbCameraPreview.SizeMode = PictureBoxSizeMode.Normal
        camera = New VideoCapture(cameraIndex, VideoCaptureAPIs.DSHOW)

        If camera Is Nothing OrElse Not camera.IsOpened Then

            MessageBox.Show(LISA6.Systemtexte.MSG_NO_CAMERA)
            Me.Close()
            Exit Sub

        End If

        tmrCamera.Start()

    End Sub


    ''' <summary>
    ''' Scales uniformly to cover the target and crops the overflow. For example, 640x480 into
    ''' 400x400 gives factors 0.625 and 0.833; the larger one yields 533x400 at x = -66, so the
    ''' sides are cut. The caller owns the returned bitmap.
    ''' </summary>
    Private Function ErzeugeBildMitFuellung(quellBild As Bitmap, zielBreite As Integer, zielHoehe As Integer) As Bitmap

        Dim zielBild As New Bitmap(zielBreite, zielHoehe)

        Dim skalierungX As Double = zielBreite / quellBild.Width
        Dim skalierungY As Double = zielHoehe / quellBild.Height
        Dim skalierung As Double = Math.Max(skalierungX, skalierungY)

        Dim neueBreite As Integer = CInt(quellBild.Width * skalierung)
        Dim neueHoehe As Integer = CInt(quellBild.Height * skalierung)
        Dim x As Integer = (zielBreite - neueBreite) \ 2
        Dim y As Integer = (zielHoehe - neueHoehe) \ 2

        Using g As Graphics = Graphics.FromImage(zielBild)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(quellBild, New Rectangle(x, y, neueBreite, neueHoehe))
        End Using

        Return zielBild
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message,
                                               ByVal keyData As System.Windows.Forms.Keys) _
        As Boolean

        Select Case (keyData)

            Case (Keys.Enter)

                ' Enter before the first frame has arrived is swallowed, so no empty capture is
                ' saved.
                If pbCameraPreview.Image Is Nothing Then

                    Return True

                Else

                    My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
                    ' The capture runs before Close because the FormClosed handler disposes the
                    ' picture box image.
                    Call UebernehmeKamerabild(SeiteAnfuegen)
                    Me.Close()
                    Return True

                End If

            Case (Keys.Up), (Keys.Down)

                Dim delta As Integer
                Dim original As Integer
                Dim neueKamera As VideoCapture

                delta = If((keyData = Keys.Up), 1, -1)
                original = cameraIndex

                tmrCamera.Stop()

                If camera IsNot Nothing Then

                    camera.Release()
                    camera.Dispose()
                    camera = Nothing

                End If

                ' Wraps around, so 9 Up goes to 0 and 0 Down goes to 9. The condition is checked
                ' after each attempt, so all ten indices, the original last, are tried. If none
                ' opens, camera stays Nothing and the timer stays stopped.
                Do

                    cameraIndex += delta
                    If cameraIndex > 9 Then cameraIndex = 0
                    If cameraIndex < 0 Then cameraIndex = 9

                    neueKamera = New VideoCapture(cameraIndex, VideoCaptureAPIs.DSHOW)

                    If neueKamera.IsOpened Then

                        camera = neueKamera
                        My.Settings.myCameraIndex = cameraIndex
                        My.Settings.Save()
                        tmrCamera.Start()
                        Exit Do

                    Else

                        ' A failed probe is disposed so it does not keep the device handle.
                        neueKamera.Dispose()

                    End If

                Loop While cameraIndex <> original

                Return True

            Case Else

                Return MyBase.ProcessCmdKey(msg, keyData)

        End Select

    End Function

    ''' <summary>
    ''' Öffnet die Kamera cameraIndex (neu); der Timer läuft, sobald sie offen ist.
    ''' </summary>
    Public Sub cbCamera_SelectedIndexChanged(sender As Object, e As EventArgs)

        ' The form may already be closed and disposed when this is called.
        If IsDisposed Then Exit Sub

        tmrCamera.Stop()

        If camera IsNot Nothing Then

            camera.Release()
            camera.Dispose()

        End If

        camera = New VideoCapture(cameraIndex, VideoCaptureAPIs.DSHOW)

        If camera.IsOpened Then tmrCamera.Start()

    End Sub

    ''' <summary>
    ''' Live-OCR ein/aus: eingeschaltet wird das erste gezeigte Bild wie mit Enter übernommen.
    ''' </summary>
    Public Sub ToggleLiveOcr()

        liveOcrAktiv = Not liveOcrAktiv

    End Sub

    ''' <summary>
    ''' Hiding on Ctrl does not stop the timer, so frames are read again as soon as Ctrl is
    ''' released.
    ''' </summary>
    Private Sub tmrCamera_Tick(sender As Object, e As EventArgs) Handles tmrCamera.Tick

        ' Ctrl abfragen
        If (GetAsyncKeyState(Keys.LControlKey) And &H8000I) Then

            Me.Hide()

            ' In der globalen Tastenabfrage landet der Fokus irgendwie nicht wieder im MainForm :-/
            If Not Me.Owner Is Nothing Then

                Me.Owner.Show()
                Me.Owner.Activate()
                Me.Owner.Focus()

            End If

            Exit Sub

        End If

        If camera IsNot Nothing AndAlso camera.IsOpened Then

            Using frame As New Mat()

                ' A minimised window has a zero client size, which no bitmap can have.
                If Not camera.Read(frame) OrElse frame.Empty() OrElse pbCameraPreview.ClientSize.Width = 0 OrElse pbCameraPreview.ClientSize.Height = 0 Then Exit Sub

                Dim bmpTemp As Bitmap
                Dim pic As Image
                Dim buffer As Byte() = Nothing

                ' The Mat is encoded to BMP bytes so that GDI+ can decode it from a stream. The
                ' scaled copy is made inside both Using blocks, so it does not depend on the
                ' stream.
                Cv2.ImEncode(".bmp", frame, buffer)

                Using ms As New MemoryStream(buffer)

                    Using bmpTemp2 As New Bitmap(ms)

                        bmpTemp = ErzeugeBildMitFuellung(bmpTemp2, pbCameraPreview.ClientSize.Width, pbCameraPreview.ClientSize.Height)

                    End Using

                End Using

                ' The old image is disposed only after the new one is assigned, so the box never
                ' holds a disposed bitmap.
                pic = pbCameraPreview.Image
                pbCameraPreview.Image = bmpTemp

                If pic IsNot Nothing Then

                    pic.Dispose()

                End If

            End Using

            If liveOcrAktiv Then

                ' The flag is cleared first, so live OCR captures exactly one frame.
                liveOcrAktiv = False
                UebernehmeKamerabild(SeiteAnfuegen)
                Me.Close()

            End If

        End If

    End Sub

    Private Sub CamPreview_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        tmrCamera.Stop()

        If camera IsNot Nothing Then

            camera.Release()
            camera.Dispose()
            camera = Nothing

        End If

        If pbCameraPreview.Image IsNot Nothing Then

            pbCameraPreview.Image.Dispose()

            pbCameraPreview.Image = Nothing

        End If

    End Sub

    Private Sub pbCameraPreview_Paint(sender As Object, e As PaintEventArgs) Handles pbCameraPreview.Paint

        Using rahmen As New Pen(Color.Red, 5)

            ' A 5-pixel pen is centred on its path; the offset of 2 and the size reduced by 5 keep
            ' the whole stroke inside the client area.
            e.Graphics.DrawRectangle(rahmen, 2, 2, pbCameraPreview.ClientSize.Width - 5, pbCameraPreview.ClientSize.Height - 5)

        End Using

    End Sub

    ' ======================================================================
    ' Methoden
    ' ======================================================================

    Private Sub UebernehmeKamerabild(anfuegen As Boolean)

        If Not pbCameraPreview.Image Is Nothing Then

            Dim scansOrdner As String = "C:\LISA6\Scans"
            ' The "N" format gives 32 hex digits without dashes, so each capture gets a unique
            ' file name.
            Dim neuerDateiname As String = Path.Combine(scansOrdner, "CAM_" & Guid.NewGuid().ToString("N") & ".jpg")

            ' The saved image is the scaled, cropped preview, not the raw camera frame; copying it
            ' leaves the displayed bitmap untouched.
            Using frischesBild As New Bitmap(pbCameraPreview.Image)

                frischesBild.Save(neuerDateiname, Imaging.ImageFormat.Jpeg)

            End Using

            ' prüfen, ob als Owner ein Form1 übergeben wurde, dann Methode triggern
            Dim ownerForm As Form1 = TryCast(Me.Owner, Form1)

            ' If the owner is not a Form1, the JPEG stays on disk and no one processes it.
            If Not ownerForm Is Nothing Then

                ownerForm.VerarbeiteKameraBild(neuerDateiname, anfuegen)

            End If

        End If

    End Sub

    Private Sub CamPreview_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        ' This fires for any Ctrl key because KeyPreview is on; it only hides the window, without
        ' moving focus to the owner.
        If e.KeyCode = Keys.ControlKey Then

            Me.Hide()

        End If

    End Sub


End Class
