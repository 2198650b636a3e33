' Holds the main form's state and the start and end of its lifetime. The fields cover the program
' mode, the color scheme, a speech synthesizer, reading position and highlight tracking, archive
' browsing, feeder scan queues, translation queues and several WinForms timers. Thin shared
' wrappers pass native window and keyboard calls on to User32. The constructor builds the designer
' controls, and Dispose releases the designer's component container before the base form.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Speech.Synthesis
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ' =====================================================
    '   PROGRAMMMODUS
    ' =====================================================

    Private aktuellerModus As ProgrammModus = ProgrammModus.Wartemodus

    ' Farbschema der Oberfläche
    Private aktuellesSchema As FarbSchema = FarbSchema.Weiss

    Private istInvertiert As Boolean = False

    'Stimmenladen  
    Private stimmenWerdenGeladen As Boolean = False
    Private stimmeProgrammgesteuert As Boolean = False

    ''' <summary>
    ''' Read once, when the form instance is created, so a later change to the thread's UI culture
    ''' does not reach this field unless it is assigned again.
    ''' </summary>
    Private lisaUICulture As CultureInfo = CultureInfo.CurrentUICulture

    ''' <summary>
    ''' Initial count 1 and maximum 1, so only one caller can hold it at a time; releasing it
    ''' without a matching wait throws instead of raising the count.
    ''' </summary>
    Private ReadOnly uebersetzungsSperre As New SemaphoreSlim(1, 1)
    Private manuellerBedienIndex As Integer = 0
    ''' <summary>
    ''' MinValue stands for no announcement yet, so any elapsed-time check against it sees a very
    ''' large gap.
    ''' </summary>
    Private letzteManuelleWertAnsage As DateTime = DateTime.MinValue

    ''' <summary>
    ''' A WinForms timer ticks on the UI thread every 50 ms once started; WithEvents lets Handles
    ''' clauses attach to its Tick.
    ''' </summary>
    Private WithEvents tmrKameraNachStrg As New System.Windows.Forms.Timer With {.Interval = 50}

    Private archivAktiv As Boolean = False
    Private archivDateien As New List(Of String)
    ''' <summary>
    ''' -1 means no archive entry is selected; valid values run from 0 to archivDateien.Count - 1.
    ''' </summary>
    Private archivIndex As Integer = -1
    Private aktuelleArchivDatei As String = ""

    Private seiteLoeschenBestaetigungAktiv As Boolean = False
    Private archivLoeschenBestaetigungAktiv As Boolean = False
    Private scanOhneSpeichernBestaetigungAktiv As Boolean = False
    Private systemMeldungAktiv As Boolean = False ' Gesperrt für andere Meldungen, wenn eine Meldung kommt.
    Private aktuellerSystemPrompt As Prompt = Nothing
    Private aktuellerDokumentPrompt As Prompt = Nothing

    ''' <summary>
    ''' Absolute paths fixed to drive C, shared by every instance.
    ''' </summary>
    Private ReadOnly demoPfad As String = "C:\LISA6\demo.dat"
    Private demoStart As DateTime
    Private demoEnde As DateTime
    Private letzterGueltigerStart As DateTime

    Private WithEvents tmrInsertDouble As New System.Windows.Forms.Timer With {.Interval = 350}
    Private insertDoubleWartet As Boolean = False

    Private seiteVorherEinfuegenAktiv As Boolean = False

    Private adfSeiten As New List(Of ADFSeite)
    Private adfScanQueue As New Queue(Of ADFScanAuftrag)
    ''' <summary>
    ''' The count starts at 0, so the first wait blocks until something calls Release.
    ''' </summary>
    Private adfQueueSignal As New SemaphoreSlim(0)
    Private adfScanAbgeschlossen As Boolean = False
    Private adfOcrAktiv As Boolean = False
    Private adfLaufAktiv As Boolean = False
    Private adfGeladeneSeiten As Integer = 0
    Private adfFinalisierungAktiv As Boolean = False

    Private WithEvents synthesizer As SpeechSynthesizer = New SpeechSynthesizer()

    Private isScanning As Boolean = False
    Private seitenAnzahl As Integer = 0
    ''' <summary>
    ''' No interval is set here, so it keeps the WinForms default of 100 ms.
    ''' </summary>
    Private WithEvents tmrSpulen As New System.Windows.Forms.Timer
    Private spulRichtung As Integer = 0
    Private spulGrenzeErreicht As Boolean = False
    Private WithEvents tmrSeitenSpulen As New System.Windows.Forms.Timer
    Private spulHatBewegt As Boolean = False

    Private seitenSpulRichtung As Integer = 0
    Private seitenSpulGrenzeErreicht As Boolean = False
    Private seitenSpulWarAmLesen As Boolean = False
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so Length is 0 before any text is loaded.
    ''' </summary>
    Private saetze As String() = Array.Empty(Of String)()

    Private satzSprachen As New List(Of String)
    Private seitenStartSaetze As New List(Of Integer)

    Private aktuellerSatzIndex As Integer = 0
    Private wortIndexImSatz As Integer = 0
    Private satzStartInRTB As Integer = 0

    Private erkannteSpracheKuerzel As String = "DE"
    Private letzteRotation As Global.Windows.Graphics.Imaging.BitmapRotation = Global.Windows.Graphics.Imaging.BitmapRotation.None
    ''' <summary>
    ''' -1 in start and length means no highlight has been applied yet.
    ''' </summary>
    Private letzterHighlightStart As Integer = -1
    Private letzteHighlightLaenge As Integer = -1
    Private letztesWort As String = ""
    Private mlSatzAbschnitte As New List(Of List(Of MLAbschnitt))

    Private endScrollAktiv As Boolean = False

    Private WithEvents tmrUebersetzung As New System.Windows.Forms.Timer With {.Interval = 5000}

    Private BevorzugteStimmen As New Dictionary(Of String, String)

    Private uebersetzungsAuswahlAktiv As Boolean = False
    ''' <summary>
    ''' Nothing until a source is assigned.
    ''' </summary>
    Private uebersetzungsAuswahlTcs As TaskCompletionSource(Of Boolean)
    Private uebersetzungsVorgangsNummer As Integer = 0
    Private uebersetzungsEntscheidungen As New Dictionary(Of String, Boolean)
    Private uebersetzungsWarteschlange As New Queue(Of UebersetzungsAuftrag)
    Private uebersetzungsWarteschlangeAktiv As Boolean = False
    Private aufgeschobeneSeitenPruefungen As New Dictionary(Of Integer, UebersetzungsAuftrag)
    Private aufgeschobeneSeitenPruefungAktiv As Boolean = False
    Private mlSprechQueue As New Queue(Of MLAbschnitt)
    Private mlAktiv As Boolean = False

    Private mlAktuellerAbschnittStart As Integer = 0
    Private mlNaechsterWortIndex As Integer = 0
    Private sprechAbschnitte As New List(Of SprechAbschnitt)
    Private aktuellerSprechAbschnittIndex As Integer = -1
    Private aktuellerSprechAbschnitt As SprechAbschnitt = Nothing
    Private sprechAbschnittAktiv As Boolean = False

    Private ReadOnly scanPfad As String = "C:\LISA6\Scans\Scan.jpg"
    Private ReadOnly settingsPfad As String = "C:\LISA6\settings.txt"
    Private ReadOnly archivPfad As String = "C:\LISA6\Archiv"

    ''' <summary>
    ''' Win32 edit-control message that scrolls by wParam characters horizontally and lParam lines
    ''' vertically.
    ''' </summary>
    Private Const EM_LINESCROLL As Integer = &HB6

    ''' <summary>
    ''' Passes all arguments straight to User32.SendMessage and returns its result unchanged.
    ''' </summary>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return User32.SendMessage(hWnd, msg, wParam, lParam)
    End Function

    ''' <summary>
    ''' In Win32, passing a handle stops that window from redrawing, and passing IntPtr.Zero unlocks
    ''' it; only one window can be locked at a time.
    ''' </summary>
    Private Shared Function LockWindowUpdate(hWnd As IntPtr) As Boolean
        Return User32.LockWindowUpdate(hWnd)
    End Function

    ''' <summary>
    ''' The returned Short is negative when the key's high bit is set, meaning the key is down at
    ''' the time of the call.
    ''' </summary>
    Private Shared Function GetAsyncKeyState(vKey As Integer) As Short
        Return User32.GetAsyncKeyState(vKey)
    End Function

    ''' <summary>
    ''' Field initializers run before this body, so the timers and synthesizer already exist when
    ''' InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is disposed only on an explicit Dispose, not during finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so the base form is still disposed if disposing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
