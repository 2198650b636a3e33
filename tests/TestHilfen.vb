Imports System.Reflection
Imports System.Threading

' One form at a time: Windows Forms under Mono and the shared working folder allow no parallel tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's private members by reflection, as the program joins them, and reads
''' what the speech stand-in prints.
''' </summary>
Public Module TestHilfen

    Private Const Alle As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Function Rufe(ziel As Object, name As String, ParamArray args() As Object) As Object
        Dim methode = ziel.GetType().GetMethods(Alle).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Return methode.Invoke(ziel, args)
    End Function

    ''' <summary>Awaits a Task that a private Async member returns, pumping the UI meanwhile.</summary>
    Public Sub RufeUndWarte(ziel As Object, name As String, ParamArray args() As Object)
        Dim aufgabe = CType(Rufe(ziel, name, args), Threading.Tasks.Task)
        Warte(Function() aufgabe.IsCompleted, 120)
        aufgabe.GetAwaiter().GetResult()
    End Sub

    ''' <summary>A field, or a WithEvents control (a property in Visual Basic).</summary>
    Public Function Feld(ziel As Object, name As String) As Object
        Dim f = ziel.GetType().GetField(name, Alle)
        If f IsNot Nothing Then Return f.GetValue(ziel)
        Return ziel.GetType().GetProperty(name, Alle).GetValue(ziel)
    End Function

    Public Sub SetzeFeld(ziel As Object, name As String, wert As Object)
        Dim f = ziel.GetType().GetField(name, Alle)
        If f IsNot Nothing Then f.SetValue(ziel, wert) Else ziel.GetType().GetProperty(name, Alle).SetValue(ziel, wert)
    End Sub

    Public Function Eigenschaft(ziel As Object, name As String) As Object
        Return ziel.GetType().GetProperty(name, Alle).GetValue(ziel)
    End Function

    ''' <summary>My.Settings of the program.</summary>
    Public Sub Einstellung(name As String, wert As Object)
        Dim settings = GetType(Form1).Assembly.GetType("LISA6.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings.GetType().GetProperty(name).SetValue(settings, wert)
    End Sub

    ''' <summary>
    ''' A fresh working folder (the program's C:\LISA6\… names live there), no registry entry, and
    ''' German as the user's language, as the README starts the program.
    ''' </summary>
    Public Function NeuerArbeitsordner() As String
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = New Globalization.CultureInfo("de-DE")
        Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.DefaultThreadCurrentUICulture
        Dim ordner = Path.Combine(Path.GetTempPath(), "lisa6-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(ordner, "C:\LISA6\Scans"))
        Directory.CreateDirectory(Path.Combine(ordner, "C:\LISA6\Archiv"))
        Environment.CurrentDirectory = ordner
        Registry.CurrentUser.DeleteSubKeyTree("Software\LISA6", False)
        Return ordner
    End Function

    ''' <summary>Pumps the UI until the condition holds; False after the time is up.</summary>
    Public Function Warte(bedingung As Func(Of Boolean), Optional sekunden As Integer = 30) As Boolean
        Dim ende = DateTime.Now.AddSeconds(sekunden)
        While Not bedingung()
            If DateTime.Now > ende Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Runs the action and closes the message box it shows; returns the box's text ("" when none).
    ''' </summary>
    Public Function FangeMeldung(aktion As Action) As String
        Dim text As String = ""
        Using uhr As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler uhr.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        Dim feldText = f.GetType().GetField("msgbox_text", Alle)
                        If feldText IsNot Nothing Then
                            text = CStr(feldText.GetValue(f))
                            f.Close()
                        End If
                    Next
                End Sub
            uhr.Start()
            aktion()
        End Using
        Return text
    End Function

End Module

''' <summary>
''' Collects what the speech stand-in prints ("[voice] text") while it is alive. Make it after the
''' first form: the stand-in sets the console's encoding once, which replaces Console.Out.
''' </summary>
Public Class Sprachlog
    Implements IDisposable

    Private ReadOnly vorher As TextWriter = Console.Out
    Private ReadOnly puffer As New StringWriter()

    Public Sub New()
        Console.SetOut(TextWriter.Synchronized(puffer))
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock puffer
                Return puffer.ToString()
            End SyncLock
        End Get
    End Property

    Public Function WarteAuf(teil As String, Optional sekunden As Integer = 30) As Boolean
        Return Warte(Function() Text.Contains(teil), sekunden)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(vorher)
    End Sub

End Class
