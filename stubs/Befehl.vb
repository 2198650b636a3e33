' Runs a Debian program for the stand-ins (tesseract for the OCR, catdoc for Word).
Imports System.Diagnostics
Imports System.Text

Friend Module Befehl

    ''' <summary>Standard output (UTF-8) of the program; an exit code other than 0 throws.</summary>
    Friend Function Ausgabe(programm As String, argumente As String) As String
        Dim info As New ProcessStartInfo(programm, argumente) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.UTF8, .StandardErrorEncoding = Encoding.UTF8}
        Using p = Process.Start(info)
            Dim fehler = p.StandardError.ReadToEndAsync()
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(programm & " " & argumente & ": " & fehler.Result.Trim())
            Return text
        End Using
    End Function

End Module
