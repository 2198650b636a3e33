' Stand-in for Windows' System.Speech.Synthesis (a speech device), on Debian's espeak-ng.
' There is no sound device: a spoken prompt is written to standard output as "[voice name] text"
' and its words are reported one by one, paced by Rate. Only with SetOutputToWaveFile does
' espeak-ng really synthesize, into a WAV file.
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace System.Speech.Synthesis

    ''' <summary>
    ''' Queues prompts on one chained task so they run strictly in order, each with its own cancel
    ''' and done signals; events go to the creating thread's context when there is one. Cancelling
    ''' sets the signals of every pending prompt.
    ''' </summary>
    Public Class VoiceInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property Culture As CultureInfo
        Friend ReadOnly Property EspeakFile As String   ' e.g. "gmw/de", for espeak-ng -v
        Friend Sub New(name As String, culture As CultureInfo, file As String)
            Me.Name = name : Me.Culture = culture : EspeakFile = file
        End Sub
    End Class

    Public Class InstalledVoice
        Public ReadOnly Property VoiceInfo As VoiceInfo
        Public ReadOnly Property Enabled As Boolean = True
        Friend Sub New(info As VoiceInfo)
            VoiceInfo = info
        End Sub
    End Class

    Public Class Prompt
        Friend ReadOnly Text As String, Voice As VoiceInfo, Rate As Integer
        Friend ReadOnly CancelSignal As New ManualResetEventSlim(), Done As New ManualResetEventSlim()
        Friend Sub New(text As String, voice As VoiceInfo, rate As Integer)
            Me.Text = text : Me.Voice = voice : Me.Rate = Math.Max(-10, Math.Min(10, rate))
        End Sub
    End Class

    Public Class PromptBuilder
        Friend ReadOnly Parts As New List(Of (Voice As String, Text As String))
        Private ReadOnly voices As New Stack(Of String)

        Public Sub StartVoice(name As String)
            voices.Push(name)
        End Sub

        Public Sub AppendText(textToAppend As String)
            Parts.Add((If(voices.Count > 0, voices.Peek(), Nothing), textToAppend))
        End Sub

        Public Sub EndVoice()
            If voices.Count > 0 Then voices.Pop()
        End Sub
    End Class

    Public Class SpeakProgressEventArgs
        Inherits EventArgs
        Public ReadOnly Property Prompt As Prompt
        Public ReadOnly Property Text As String
        Public ReadOnly Property CharacterPosition As Integer
        Friend Sub New(prompt As Prompt, text As String, position As Integer)
            Me.Prompt = prompt : Me.Text = text : CharacterPosition = position
        End Sub
    End Class

    Public Class SpeakCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Prompt As Prompt
        Public ReadOnly Property Cancelled As Boolean
        Friend Sub New(prompt As Prompt, cancelled As Boolean)
            Me.Prompt = prompt : Me.Cancelled = cancelled
        End Sub
    End Class

    Public Class SpeechSynthesizer
        Implements IDisposable

        Private Shared ReadOnly installed As New Lazy(Of ReadOnlyCollection(Of InstalledVoice))(AddressOf ReadVoices)
        ' Nothing when the creating thread had no context: events are then raised on the worker, in order.
        Private ReadOnly context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly gate As New Object()
        Private ReadOnly pending As New List(Of Prompt)   ' the running prompt and the queued ones
        Private queueTail As Task = Task.CompletedTask
        Private waveFile As String
        Private selected As VoiceInfo

        Public Event SpeakProgress As EventHandler(Of SpeakProgressEventArgs)
        Public Event SpeakCompleted As EventHandler(Of SpeakCompletedEventArgs)

        ' The log is UTF-8 whatever locale the C library has, so umlauts reach it.
        Shared Sub New()
            Console.OutputEncoding = New UTF8Encoding(False)
        End Sub

        Public Sub New()
            Dim ui = CultureInfo.CurrentUICulture
            Dim voices = installed.Value.Select(Function(v) v.VoiceInfo)
            ' Picks a voice by UI culture and leaves Voice as Nothing when espeak-ng lists no
            ' voices, unlike System.Speech, which starts with the system's default voice.
            selected = If(voices.FirstOrDefault(Function(v) v.Culture.Name = ui.Name),
                       If(voices.FirstOrDefault(Function(v) v.Culture.TwoLetterISOLanguageName = ui.TwoLetterISOLanguageName),
                          voices.FirstOrDefault()))
        End Sub

        Public ReadOnly Property Voice As VoiceInfo
            Get
                Return selected
            End Get
        End Property

        ''' <summary>
        ''' Neither property is checked: System.Speech throws ArgumentOutOfRangeException for Rate
        ''' outside -10..10 or Volume outside 0..100. This stub clamps Rate only when a Prompt is
        ''' built and passes Volume to espeak-ng unchanged.
        ''' </summary>
        Public Property Rate As Integer   ' -10 (slow) .. 10 (fast)
        Public Property Volume As Integer = 100

        Public Function GetInstalledVoices() As ReadOnlyCollection(Of InstalledVoice)
            Return installed.Value
        End Function

        Public Sub SelectVoice(name As String)
            Dim found = FindVoice(name)
            If found Is Nothing Then Throw New ArgumentException($"Voice '{name}' is not installed.", NameOf(name))
            selected = found
        End Sub

        Public Sub SetOutputToWaveFile(path As String)
            waveFile = path
        End Sub

        ''' <summary>
        ''' Ignores SetOutputToWaveFile and still prints, whereas System.Speech also sends
        ''' SpeakAsync output to the wave file.
        ''' </summary>
        Public Function SpeakAsync(textToSpeak As String) As Prompt
            Return Enqueue(New Prompt(textToSpeak, Voice, Rate))
        End Function

        ' Waits only for the worker, never for the posted events, so it may be called on the UI thread.
        Public Sub Speak(textToSpeak As String)
            Dim builder As New PromptBuilder()
            builder.AppendText(textToSpeak)
            Speak(builder)
        End Sub

        Public Sub Speak(promptBuilder As PromptBuilder)
            ' With a wave file set, no SpeakProgress or SpeakCompleted event is raised, unlike
            ' System.Speech.
            If waveFile IsNot Nothing Then
                WriteWave(promptBuilder)
                Return
            End If
            Dim last As Prompt = Nothing
            For Each part In promptBuilder.Parts
                last = Enqueue(New Prompt(part.Text, If(FindVoice(part.Voice), Voice), Rate))
            Next
            last?.Done.Wait()
        End Sub

        Public Sub SpeakAsyncCancelAll()
            SyncLock gate
                For Each p In pending
                    p.CancelSignal.Set()
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Only cancels pending prompts; the synthesizer stays usable afterwards, whereas
        ''' System.Speech throws ObjectDisposedException on later use.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SpeakAsyncCancelAll()
        End Sub

        Private Function Enqueue(p As Prompt) As Prompt
            SyncLock gate
                pending.Add(p)
                queueTail = queueTail.ContinueWith(Sub(t) Run(p), CancellationToken.None,
                                                   TaskContinuationOptions.None, TaskScheduler.Default)
            End SyncLock
            Return p
        End Function

        ' Worker: one prompt at a time, in the order they were queued.
        Private Sub Run(p As Prompt)
            Dim cancelled As Boolean
            Try
                If Not p.CancelSignal.IsSet Then
                    Console.WriteLine($"[{p.Voice?.Name}] {p.Text}")
                    Console.Out.Flush()
                    ' about 200 ms a word at Rate 0, a third of that at 10, three times at -10
                    Dim pause = TimeSpan.FromMilliseconds(200 * Math.Pow(3, -p.Rate / 10))
                    For Each word As Match In Regex.Matches(p.Text, "\w+(?:['’-]\w+)*")
                        Dim e As New SpeakProgressEventArgs(p, word.Value, word.Index)
                        Raise(Sub() RaiseEvent SpeakProgress(Me, e))
                        If p.CancelSignal.Wait(pause) Then Exit For
                    Next
                End If
            Finally
                SyncLock gate
                    pending.Remove(p)
                    cancelled = p.CancelSignal.IsSet
                End SyncLock
                Raise(Sub() RaiseEvent SpeakCompleted(Me, New SpeakCompletedEventArgs(p, cancelled)))
                p.Done.Set()
            End Try
        End Sub

        Private Sub Raise(action As Action)
            If context Is Nothing Then action() Else context.Post(Sub(state) action(), Nothing)
        End Sub

        Private Shared Function FindVoice(name As String) As VoiceInfo
            Return installed.Value.Select(Function(v) v.VoiceInfo).FirstOrDefault(Function(v) v.Name = name)
        End Function

        ' Runs espeak-ng once per part, each with its own voice, and joins the PCM data into one WAV.
        Private Sub WriteWave(builder As PromptBuilder)
            Dim data As New MemoryStream()
            Dim sampleRate = 22050
            Dim speed = CInt(Math.Max(80, Math.Min(450, 175 * Math.Pow(3, Rate / 10))))
            For Each part In builder.Parts
                Dim v = If(FindVoice(part.Voice), Voice)
                Dim tmp = Path.GetTempFileName()
                Try
                    Dim args = $"-b 1 -s {speed} -a {Volume} -w ""{tmp}""" & If(v Is Nothing, "", $" -v {v.EspeakFile}")
                    Using proc = Process.Start(New ProcessStartInfo("espeak-ng", args) With {
                                               .UseShellExecute = False, .RedirectStandardInput = True})
                        Dim bytes = Encoding.UTF8.GetBytes(part.Text)
                        proc.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
                        proc.StandardInput.Close()
                        proc.WaitForExit()
                        If proc.ExitCode <> 0 Then Throw New InvalidOperationException($"espeak-ng failed ({proc.ExitCode}).")
                    End Using
                    Dim wav = File.ReadAllBytes(tmp)   ' espeak-ng writes a plain 44-byte header
                    If wav.Length > 44 Then
                        sampleRate = BitConverter.ToInt32(wav, 24)
                        data.Write(wav, 44, wav.Length - 44)
                    End If
                Finally
                    File.Delete(tmp)
                End Try
            Next
            Using w As New BinaryWriter(File.Create(waveFile))
                w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(CInt(36 + data.Length))
                w.Write(Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16) : w.Write(1S) : w.Write(1S)
                w.Write(sampleRate) : w.Write(sampleRate * 2) : w.Write(2S) : w.Write(16S)
                w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(CInt(data.Length))
                data.WriteTo(w.BaseStream)
            End Using
        End Sub

        ' espeak-ng --voices: Pty Language Age/Gender VoiceName File [Other Languages]
        Private Shared Function ReadVoices() As ReadOnlyCollection(Of InstalledVoice)
            Dim output = ""
            Try
                Using proc = Process.Start(New ProcessStartInfo("espeak-ng", "--voices") With {
                                           .UseShellExecute = False, .RedirectStandardOutput = True,
                                           .StandardOutputEncoding = Encoding.UTF8})
                    output = proc.StandardOutput.ReadToEnd()
                    proc.WaitForExit()
                End Using
            Catch ex As ComponentModel.Win32Exception   ' espeak-ng not installed: no voices
            End Try
            Dim list As New List(Of InstalledVoice)
            For Each line In output.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                Dim cols = line.Split({" "c, ControlChars.Tab, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                If cols.Length < 5 Then Continue For
                Dim culture = CultureOf(cols(1))
                If culture IsNot Nothing Then list.Add(New InstalledVoice(New VoiceInfo(cols(3), culture, cols(4))))
            Next
            Return list.AsReadOnly()
        End Function

        ' "en-gb-scotland" -> "en-gb" -> "en": the longest prefix that CultureInfo knows.
        Private Shared Function CultureOf(code As String) As CultureInfo
            Do
                Try
                    Return CultureInfo.GetCultureInfo(code)
                Catch ex As ArgumentException
                End Try
                Dim cut = code.LastIndexOf("-"c)
                If cut <= 0 Then Return Nothing
                code = code.Substring(0, cut)
            Loop
        End Function
    End Class
End Namespace
