' Builds a license code tied to this machine's hardware, reads it aloud, and accepts an unlock
' code only if it equals the HMAC-derived code for that license code. ErzeugeLizenzCode hashes WMI
' serials and the Windows MachineGuid. ErzeugeFreischaltcode maps an HMAC of the license code onto
' a 32-symbol alphabet. On a match, btnRegOK_Click stores both codes under the current user's
' registry and closes with OK. The demo button closes with Cancel.
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports System.Speech.Synthesis

Partial Public Class Register
    ''' <summary>
    ''' One synthesizer serves every handler. Speak is synchronous, so each announcement blocks the
    ''' UI thread and typed characters are echoed one after another.
    ''' </summary>
    Private ReadOnly registerSynthesizer As New SpeechSynthesizer


    Private Sub Register_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.StartPosition = FormStartPosition.CenterParent

        ' ==== WICHTIG: KEYPRESS im Formular aktivieren ====
        Me.KeyPreview = True
        ' ==== Lizenzcode erzeugen ====
        tbLicCode.ReadOnly = True

        ' Load runs before Shown, so the code is already in the text box when Register_Shown reads
        ' it aloud.
        tbLicCode.Text = ErzeugeLizenzCode()
    End Sub


    Private Sub Register_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        registerSynthesizer.Speak("LISA-Registrierung. Ihr Lizenzcode ist " & tbLicCode.Text)
    End Sub

    Private Sub Register_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F10 Then
            ' Lizenzcode in die Zwischenablage kopieren
            Clipboard.SetText(tbLicCode.Text)

            ' ==== Sprachausgabe ====
            registerSynthesizer.Speak("Ihr Lizenzcode ist " & tbLicCode.Text)

            ' KeyPreview, set in Load, routes F10 here first; marking it handled keeps the focused
            ' control from also processing it.
            e.Handled = True
        End If
    End Sub

    Private Sub tbUnlockCode_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbUnlockCode.KeyPress
        ' Buchstaben und Zahlen als Sprachausgabe
        If Char.IsLetterOrDigit(e.KeyChar) OrElse e.KeyChar = "-"c Then
            registerSynthesizer.Speak(e.KeyChar.ToString())
        End If
    End Sub

    Private Sub tbUnlockCode_Enter(sender As Object, e As EventArgs) Handles tbUnlockCode.Enter
        ' Sprachausgabe beim Betreten des Feldes
        registerSynthesizer.Speak("Eingabe Freischaltcode")
    End Sub

    Private Sub btnRegOK_Click(sender As Object, e As EventArgs) Handles btnRegOK.Click
        ' Both sides are trimmed and upper-cased, so a typed "ul-abcdefg" with spaces still
        ' matches "UL-ABCDEFG".
        Dim lizenzCode = tbLicCode.Text.Trim().ToUpperInvariant()
        Dim eingabeCode = tbUnlockCode.Text.Trim().ToUpperInvariant()

        ' Abbruch wenn Eingabe leer
        If String.IsNullOrWhiteSpace(eingabeCode) Then Return

        ' ==== Freischaltcode berechnen und vergleichen ====
        Dim korrekterCode = ErzeugeFreischaltcode(lizenzCode)
        ' The typed code must include the "UL-" prefix, because the comparison is on the whole
        ' string.
        If eingabeCode <> korrekterCode Then
            MessageBox.Show(Global.LISA6.LISA6.Systemtexte.MSG_LICENSE_INVALID)
            Return
        End If

        ' ==== Freischaltcode ist korrekt → Licence in Registry eintragen ====
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\LISA6")
            key.SetValue("Licensed", "1")
            key.SetValue("LicenceCode", lizenzCode)
            key.SetValue("UnlockCode", eingabeCode)
        End Using

        MessageBox.Show(Global.LISA6.LISA6.Systemtexte.MSG_LICENSE_ACTIVATION_SUCCESS)

        ' Dialog schließen – Programm geht in Normalbetrieb
        Me.DialogResult = DialogResult.OK
        ' A caller using ShowDialog can tell activation (OK) apart from demo mode (Cancel, set by
        ' btnRegDemo_Click).
        Me.Close()
    End Sub

    Private Sub btnRegDemo_Click(sender As Object, e As EventArgs) Handles btnRegDemo.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ' ================================================================
    ' ===================== Lizenzcode erzeugen ======================
    ' ================================================================
    Public Shared Function ErzeugeLizenzCode() As String

        ' ==== Hardware- und System-IDs lesen ====

        Dim boardSerial As String = LeseWmiWert("Win32_BaseBoard", "SerialNumber")
        ' A failed WMI lookup yields "", so the fingerprint still forms, with an empty field
        ' between two separators.
        Dim biosSerial As String = LeseWmiWert("Win32_BIOS", "SerialNumber")
        Dim cpuId As String = LeseWmiWert("Win32_Processor", "ProcessorId")

        ' ==== Windows MachineGuid lesen ====
        Dim machineGuid As String = ""

        ' If the key is absent, machineGuid stays "" and the combined string ends in "|".
        Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
            If key IsNot Nothing Then
                machineGuid = CStr(key.GetValue("MachineGuid", ""))
            End If
        End Using

        ' ==== IDs kombinieren ====
        Dim hardwareKombi = boardSerial.Trim().ToUpperInvariant() & "|" &
                            biosSerial.Trim().ToUpperInvariant() & "|" &
                            cpuId.Trim().ToUpperInvariant() & "|" &
                            machineGuid.Trim().ToUpperInvariant()

        ' ==== SHA-256 Hash erzeugen ====
        Dim hashBytes = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(hardwareKombi))
        ' BitConverter gives uppercase hex pairs joined by hyphens. Removing the hyphens leaves 64
        ' characters.
        Dim hashHex = BitConverter.ToString(hashBytes).Replace("-", "")

        ' The hex string has 64 uppercase digits, and only the first 16 are used. For example,
        ' a hash starting "1A2B3C4D5E6F7081" gives "L6-1A2B-3C4D-5E6F-7081".
        Return $"L6-{hashHex.Substring(0, 4)}-{hashHex.Substring(4, 4)}-{hashHex.Substring(8, 4)}-{hashHex.Substring(12, 4)}"
    End Function

    ''' <summary>
    ''' Erster Wert von eigenschaft in der WMI-Klasse klasse; "" bei jedem Fehler.
    ''' </summary>
    Private Shared Function LeseWmiWert(klasse As String, eigenschaft As String) As String
        Try
            ' The Return inside the loop means only the first instance's value is used, even when
            ' the query yields several rows.
            Using suche As New ManagementObjectSearcher($"SELECT {eigenschaft} FROM {klasse}")
                For Each eintrag As ManagementObject In suche.Get()
                    Return Convert.ToString(eintrag(eigenschaft))
                Next
            End Using
        Catch
        End Try
        ' This line is reached when the query yields no rows or throws; any exception is swallowed
        ' here.
        Return ""
    End Function

    ' ==== Freischaltcode aus dem Lizenzcode erzeugen ====
    Public Shared Function ErzeugeFreischaltcode(lizenzCode As String) As String

        ' ==== Geheimer Schlüssel für die Signatur ====

        Dim geheimerSchluessel = System.Text.Encoding.UTF8.GetBytes("<UNLOCK-SECRET-KEY>")
        ' Normalizing here makes the result independent of case and padding in the argument,
        ' matching the normalization in btnRegOK_Click.
        Dim lizenzBytes = System.Text.Encoding.UTF8.GetBytes(lizenzCode.Trim().ToUpperInvariant())

        ' ==== HMAC-SHA-256 erzeugen ====

        Using hmac = New System.Security.Cryptography.HMACSHA256(geheimerSchluessel)
            Dim hashBytes = hmac.ComputeHash(lizenzBytes)

            ' The 32 symbols omit I, O, 0 and 1. Because 256 is a multiple of 32, each symbol is
            ' equally likely for a hash byte.
            Dim zeichenSatz = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
            Dim sb = New System.Text.StringBuilder()

            For i = 0 To 6
                ' Each of the first seven hash bytes picks one symbol. For example, byte 75 gives
                ' 75 Mod 32 = 11, which selects "M".
                sb.Append(zeichenSatz(hashBytes(i) Mod zeichenSatz.Length))
            Next

            ' The result is always "UL-" followed by seven symbols, ten characters in total.
            Return $"UL-{sb.ToString()}"
        End Using

    End Function

End Class
