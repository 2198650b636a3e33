Imports System.Drawing
Imports System.Reflection

''' <summary>J9, J10, J12 to J17: reading keys, archive, settings, report, languages, preview window.</summary>
Public Class ReadingTests

    ''' <summary>
    ''' The path is relative, so it resolves inside the working folder that NeuerArbeitsordner makes
    ''' current for each test.
    ''' </summary>
    Private Shared ReadOnly ArchivText As String = Path.Combine("C:\LISA6\Archiv", "a.txt")
    ''' <summary>
    ''' The text has five sentences; the .info texts below put the page starts at sentences 0 and 3.
    ''' </summary>
    Private Const Text2Seiten As String = "Der Hund schläft. Die Katze spielt. Das Haus ist alt. Der Zug fährt ab. Wir gehen heim."

    ''' <summary>A started Form1 (fast speech) with a text in the archive: a.txt and, if given, a.info.</summary>
    Private Shared Function FormMitArchivText(text As String, Optional info As String = Nothing) As Form1
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        Einstellung("mySpeed", 10)
        File.WriteAllText(ArchivText, text)
        ' The .info sits beside a.txt under the same base name. Without it the archive counts the
        ' text as one page.
        If info IsNot Nothing Then File.WriteAllText(Path.ChangeExtension(ArchivText, ".info"), info)
        Dim f As New Form1()
        ' The form is never shown, so its Load handler is called by reflection. The caller owns
        ' the form and disposes it.
        Rufe(f, "Form1_Load", f, EventArgs.Empty)
        Return f
    End Function

    ''' <summary>
    ''' Calls ProcessCmdKey with an empty Message and the key, so key handling runs without a
    ''' focused window.
    ''' </summary>
    Private Shared Sub Taste(f As Form1, taste As Keys)
        Rufe(f, "ProcessCmdKey", New Message(), taste)
    End Sub

    ''' <summary>
    ''' The "] " prefix and the line end anchor a whole spoken line. "danach" then does not match
    ''' inside "Zweiter kommt danach.".
    ''' </summary>
    Private Shared Function Gesprochen(wort As String) As String
        Return "] " & wort & Environment.NewLine
    End Function

    <Fact>
    Public Sub Lesetasten_WortNachTextende_DatumVersionPause()
        Using f = FormMitArchivText("Erster Satz hier. Zweiter kommt danach."), log As New Sprachlog()
            Rufe(f, "LadeDateiInReader", ArchivText)
            ' Index 2 equals the sentence count, meaning reading has run past the last sentence.
            Assert.True(Warte(Function() CInt(Feld(f, "aktuellerSatzIndex")) = 2))
            ' after the end of the text the word keys step from behind its last word
            Taste(f, Keys.NumPad1)
            ' The first NumPad1 speaks the last word; the second steps back one word to "kommt".
            Assert.True(log.WarteAuf(Gesprochen("danach")))
            Taste(f, Keys.NumPad1)
            Assert.True(log.WarteAuf(Gesprochen("kommt")))
            Taste(f, Keys.NumPad5)
            ' Only the text before the first placeholder is compared, because the filled-in date
            ' and time vary.
            Assert.True(log.WarteAuf(Systemtexte.MSG_DATE_TIME.Split("{"c)(0)))
            Taste(f, Keys.F10)
            Assert.True(log.WarteAuf("] LISA6, "))
            Taste(f, Keys.NumPad0)
            Assert.True(log.WarteAuf(Gesprochen("Zweiter kommt danach.")))
        End Using
    End Sub

    <Fact>
    Public Sub Archiv_ListeLadenAbLesezeichen_SpeichernLoeschen()
        ' Two pages starting at sentences 0 and 3, with the bookmark on sentence 4.
        Dim info = "Seiten=2" & vbCrLf & "SeitenStartSaetze=0;3" & vbCrLf & "LesezeichenSatz=4"
        Using f = FormMitArchivText(Text2Seiten, info), log As New Sprachlog()
            Taste(f, Keys.Home)
            ' Home opens the archive list and announces file 1 with the page count of 2 taken from
            ' the .info.
            Assert.True(log.WarteAuf(Systemtexte.MSG_ARCHIVE_FILE_PAGES.Replace("{file}", "1").Replace("{pages}", "2")))
            ' Enter loads and resumes three sentences before the bookmark
            Taste(f, Keys.Enter)
            ' Worked: bookmark 4 minus three sentences gives index 1. Sentence 0 is therefore
            ' never spoken.
            Assert.Equal(1, CInt(Feld(f, "aktuellerSatzIndex")))
            Assert.True(log.WarteAuf(Gesprochen("Die Katze spielt.")))
            Assert.DoesNotContain(Gesprochen("Der Hund schläft."), log.Text)

            ' Insert saves to the archive. The check is for one WAV file with a RIFF header and
            ' more than 10000 bytes, plus a .info and a .txt of the same base name.
            Taste(f, Keys.Insert)
            Dim wav = Directory.GetFiles("C:\LISA6\Archiv", "*.wav").Single()
            Assert.Equal("RIFF", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(wav), 0, 4))
            Assert.True(New FileInfo(wav).Length > 10000)
            Assert.True(File.Exists(Path.ChangeExtension(wav, ".info")) AndAlso File.Exists(Path.ChangeExtension(wav, ".txt")))

            Taste(f, Keys.Home)
            Taste(f, Keys.Delete)
            Assert.True(log.WarteAuf(Systemtexte.MSG_FILE_DELETE_CONFIRM.Replace("{file}", "1")))
            Taste(f, Keys.Escape)
            ' Escape cancelled the deletion, so a.txt and the .txt written beside the WAV are both
            ' still there.
            Assert.Equal(2, Directory.GetFiles("C:\LISA6\Archiv", "*.txt").Length)
            Taste(f, Keys.Delete)
            Taste(f, Keys.Enter)
            Assert.Single(Directory.GetFiles("C:\LISA6\Archiv", "*.txt"))
            Assert.True(log.WarteAuf(Systemtexte.MSG_FILE_DELETED_NUMBER.Replace("{file}", "1")))
        End Using
    End Sub

    <Fact>
    Public Sub Einstellungen_SchriftgroesseBleibtUeberNeustart_AuswahlGesprochen()
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        ' Set before the form is made, as if a value had been kept from an earlier run.
        Einstellung("myFontSize", 30)
        Using f As New Form1(), log As New Sprachlog()
            Rufe(f, "Form1_Load", f, EventArgs.Empty)
            Assert.Equal(30, CType(Feld(f, "tbFontSize"), TrackBar).Value)
            For i = 1 To 3
                ' Three steps forward reach the font size entry, which speaks its current value
                ' 30.
                Rufe(f, "WaehleManuelleBedienfunktion", 1)
            Next
            Assert.True(log.WarteAuf(Systemtexte.MSG_FONT_SIZE_VALUE.Replace("{value}", "30")))
            ' the nine entries wrap round
            For i = 1 To 9
                Rufe(f, "WaehleManuelleBedienfunktion", -1)
            Next
            ' Worked: starting at index 3, nine steps back over nine entries wrap exactly once and
            ' land on 3 again.
            Assert.Equal(3, CInt(Feld(f, "manuellerBedienIndex")))
        End Using
    End Sub

    <Fact>
    Public Sub SprachAnalyse_F1_SchreibtBericht_UndOeffnetIhnMitXdgOpen()
        ' Saved so that Finally restores it, and later tests do not find the script below.
        Dim pfadVorher = Environment.GetEnvironmentVariable("PATH")
        Using f = FormMitArchivText("Der Hund schläft im Haus."), log As New Sprachlog()
            Dim ordner = Environment.CurrentDirectory
            ' xdg-open of the desktop, replaced by one that notes what it was asked to open
            File.WriteAllText(Path.Combine(ordner, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & ordner & "/geoeffnet""" & vbLf)
            ' The script needs its execute bit to run as a command. WaitForExit ensures the bit is
            ' set before F1 is pressed.
            Process.Start("chmod", "+x " & Path.Combine(ordner, "xdg-open")).WaitForExit()
            ' Prepended with the Unix separator ":", so this folder is searched before the
            ' system's xdg-open.
            Environment.SetEnvironmentVariable("PATH", ordner & ":" & pfadVorher)
            Try
                Taste(f, Keys.F1)
                Assert.False(File.Exists("geoeffnet"))   ' no text: nothing
                Rufe(f, "LadeDateiInReader", ArchivText)
                Taste(f, Keys.F1)
                ' Waits for content, not just the file: the shell redirection creates the file
                ' before echo writes the path.
                Assert.True(Warte(Function() File.Exists("geoeffnet") AndAlso File.ReadAllText("geoeffnet") <> ""))
                Dim bericht = File.ReadAllText("geoeffnet").Trim()
                Assert.Equal("LISA_Sprachanalyse.txt", Path.GetFileName(bericht))
                ' The report may begin with a byte order mark, which is trimmed before its first
                ' line is compared.
                Assert.StartsWith("Satz 1 | erkannt: DE", File.ReadAllText(bericht).TrimStart(ChrW(&HFEFF)))
            Finally
                Environment.SetEnvironmentVariable("PATH", pfadVorher)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Uebersetzung_Offline_LiestOriginal_StatusOFF()
        Using f = FormMitArchivText("Der Hund.")
            ' Rufe returns the method's Task(Of String). Its result must be the untranslated
            ' sentence, and the web status label must end in OFF.
            Dim aufgabe = CType(Rufe(f, "PruefeUebersetzungsAngebot", "EN", "The train leaves."), Threading.Tasks.Task(Of String))
            Assert.True(Warte(Function() aufgabe.IsCompleted))
            Assert.Equal("The train leaves.", aufgabe.Result)
            Assert.EndsWith("OFF", CType(Feld(f, "lbWWW"), Label).Text)
        End Using
    End Sub

    <Fact>
    Public Sub MehrereSprachen_ZitatMitEigenerStimme()
        ' A German sentence, an English quotation between German quotation marks, then another
        ' German sentence.
        Using f = FormMitArchivText("Der Lehrer sagte zu uns: " & ChrW(&H201E) & "The weather is very nice and we are going out." & ChrW(&H201C) & " Dann ging er in den Garten."), log As New Sprachlog()
            Rufe(f, "LadeDateiInReader", ArchivText)
            Assert.True(log.WarteAuf(Gesprochen("Dann ging er in den Garten.")))
            Dim zeilen = log.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            ' Takes the first log line ending with the given sentence and keeps the part before
            ' "]", which is the voice that spoke it.
            Dim stimme = Function(teil As String) zeilen.First(Function(z) z.EndsWith(teil)).Split("]"c)(0)
            Assert.Equal(stimme("Der Lehrer sagte zu uns:"), stimme("Dann ging er in den Garten."))
            Assert.NotEqual(stimme("Der Lehrer sagte zu uns:"), stimme("The weather is very nice and we are going out."))
        End Using
    End Sub

    <Fact>
    Public Sub Vorschaufenster_PfeileNachSatzUndSeite_DoppelklickSchliesst()
        ' Bookmark 0, so reading starts at sentence 0.
        Dim info = "Seiten=2" & vbCrLf & "SeitenStartSaetze=0;3" & vbCrLf & "LesezeichenSatz=0"
        Using f = FormMitArchivText(Text2Seiten, info)
            Rufe(f, "LadeDateiInReader", ArchivText)
            Rufe(f, "TogglePause")
            CType(Feld(f, "pbPreview"), PictureBox).Image = New Bitmap(40, 30)
            Dim indizes As New List(Of Integer)
            Dim alle = BindingFlags.Instance Or BindingFlags.NonPublic
            ' A Windows Forms timer ticks on the UI thread, so it can drive the preview window
            ' while the modal call below blocks.
            Using uhr As New Timer With {.Interval = 50}
                AddHandler uhr.Tick,
                    Sub()
                        ' The preview window is found by its title. Until it exists, the tick does
                        ' nothing.
                        Dim fenster = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text = Systemtexte.WINDOW_PREVIEW_TITLE)
                        If fenster Is Nothing Then Return
                        ' Stopped first so the key sequence runs only once.
                        uhr.Stop()
                        ' Worked: from sentence 0, Right gives 1 and Right gives 2. Down jumps to
                        ' page 2's start at 3, Up returns to page 1's start at 0, and Left stays
                        ' at 0.
                        For Each k In {Keys.Right, Keys.Right, Keys.Down, Keys.Up, Keys.Left}
                            ' OnKeyDown is protected, so it is reached by reflection with the
                            ' NonPublic flag.
                            GetType(Form).GetMethod("OnKeyDown", alle).Invoke(fenster, {New KeyEventArgs(k)})
                            indizes.Add(CInt(Feld(f, "aktuellerSatzIndex")))
                        Next
                        ' Double-clicking the window's first control closes it, which lets the
                        ' modal call return.
                        GetType(Control).GetMethod("OnDoubleClick", alle).Invoke(fenster.Controls(0), {EventArgs.Empty})
                    End Sub
                uhr.Start()
                Rufe(f, "pbPreview_DoubleClick", f, EventArgs.Empty)   ' returns when the window is closed
            End Using
            Assert.Equal({1, 2, 3, 0, 0}, indizes)
            Rufe(f, "AktiviereNeueAktion")   ' the last sentence read is not to reach the next test's log
        End Using
    End Sub

    <Fact>
    Public Sub FarbSchema_InSettingsTxt_UeberNeustart()
        ' An empty text is enough, since only the form and its saved settings matter here.
        Using f = FormMitArchivText("")
            For i = 1 To 3
                Rufe(f, "RotiereFarbSchema")
            Next
            ' The form is never shown or closed by a user, so the closing handler is called by
            ' hand to save the settings.
            Rufe(f, "Form1_FormClosing", f, New FormClosingEventArgs(CloseReason.UserClosing, False))
        End Using
        ' a value out of range keeps the scheme read before it
        File.AppendAllText("C:\LISA6\settings.txt", "ColorScheme=9" & vbCrLf)
        Using g As New Form1()
            Rufe(g, "Form1_Load", g, EventArgs.Empty)
            ' The saved scheme is 1, and it is inverted, which gives the text box a black
            ' background.
            Assert.Equal(1, CInt(Feld(g, "aktuellesSchema")))
            Assert.True(CBool(Feld(g, "istInvertiert")))
            Assert.Equal(Color.Black.ToArgb(), CType(Feld(g, "rtbOCR"), RichTextBox).BackColor.ToArgb())
        End Using
    End Sub

End Class
