Imports System.Reflection

''' <summary>
''' The rules reading rests on: language scoring and context, ML sections, archive .info, demo dates.
''' </summary>
Public Class SprachRegelTests

    ''' <summary>
    ''' One form shared by every test in this class, never loaded. Each helper overwrites its
    ''' sentence fields before reading results.
    ''' </summary>
    Private Shared ReadOnly form As New Form1()
    ''' <summary>
    ''' The German opening and closing quotation marks.
    ''' </summary>
    Private Shared ReadOnly Auf As String = ChrW(&H201E), Zu As String = ChrW(&H201C)

    Private Shared Function Wertung(besterScore As Integer, zweiterScore As Integer) As Object
        ' Creates the private nested type by reflection; True allows its non-public constructor.
        ' Only the two scores are set.
        Dim b = Activator.CreateInstance(GetType(Form1).GetNestedType("SprachBewertung", BindingFlags.NonPublic), True)
        SetzeFeld(b, "BesterScore", besterScore)
        SetzeFeld(b, "ZweiterScore", zweiterScore)
        Return b
    End Function

    Private Shared Function Klar(bewertung As Object) As Boolean
        Return CBool(Rufe(form, "IstSatzSpracheKlar", bewertung))
    End Function

    Private Shared Function Sprachen(ParamArray saetze() As String) As String()
        SetzeFeld(form, "saetze", saetze)
        ' Recomputes every sentence language with DE as the fallback language.
        Rufe(form, "AktualisiereSatzSprachenMitKontext", "DE")
        Return CType(Feld(form, "satzSprachen"), List(Of String)).ToArray()
    End Function

    Private Shared Function ML(name As String, ParamArray args() As Object) As String()
        ' The array is passed on as Rufe's ParamArray itself, so its length must equal the
        ' target's parameter count.
        Return CType(Rufe(form, name, args), List(Of String)).ToArray()
    End Function

    <Fact>
    Public Sub Bewertung_KlarAbVierTreffernUndAnderthalbfachemVorsprung()
        Dim b = Rufe(form, "BewerteSatzSprache", "Der Hund und die Katze sind nicht im Haus.")
        Assert.Equal("DE", Feld(b, "Sprache"))
        Assert.True(Klar(b))
        ' A sentence of only spaces yields "unknown".
        Assert.Equal("unknown", Feld(Rufe(form, "BewerteSatzSprache", "  "), "Sprache"))
        ' Worked: 3 hits alone are not clear, and 4 hits alone are. 6 against 4 is a lead of 1.5
        ' times and clear; 5 against 4 is 1.25 times and not.
        Assert.False(Klar(Wertung(3, 0)))
        Assert.True(Klar(Wertung(4, 0)))
        Assert.True(Klar(Wertung(6, 4)))
        Assert.False(Klar(Wertung(5, 4)))
    End Sub

    <Fact>
    Public Sub Kontext_ZweiKlareVorgaengerEntscheiden_ZitatinselTraegtSprache()
        Dim en1 = "The house is on the hill and the garden is big.", en2 = "They have a dog and the dog is old."
        SetzeFeld(form, "saetze", {en1, en2, "Okay."})
        ' "Okay." at index 2 follows two clear English sentences and becomes EN.
        Assert.Equal("EN", Rufe(form, "ErmittleSatzSpracheMitKontext", 2, "DE"))
        SetzeFeld(form, "saetze", {"Okay.", en2, "Okay."})
        ' Only one clear English sentence precedes it now, so the fallback DE applies.
        Assert.Equal("DE", Rufe(form, "ErmittleSatzSpracheMitKontext", 2, "DE"))
        ' an island opened by a quote carries its language to sentences without hits until it closes
        Assert.Equal({"EN", "EN", "EN", "DE"}, Sprachen(Auf & en1, "Okay.", "Yes." & Zu, "Dann gehen wir heim."))
        ' a quoted passage of its own between German sentences
        Dim saetze = CType(Rufe(form, "ZerlegeSaetzeEinheitlich", "Der Lehrer sagte zu uns: " & Auf & en2 & Zu & " Dann gehen wir heim."), String())
        Assert.Equal({"DE", "EN", "DE"}, Sprachen(saetze))
    End Sub

    <Fact>
    Public Sub ML_LueckenGlaettenUndZitatgrenzen()
        ' "--" gaps between two EN entries become EN.
        Assert.Equal({"EN", "EN", "EN", "EN"}, ML("FuellenMLLeerstellen", New List(Of String) From {"EN", "--", "--", "EN"}, "DE"))
        ' A gap at the start, or between different languages, takes the fallback DE.
        Assert.Equal({"DE", "EN", "DE", "FR"}, ML("FuellenMLLeerstellen", New List(Of String) From {"--", "EN", "--", "FR"}, "DE"))
        ' Worked: an island of two EN entries inside DE is smoothed to DE, while an island of
        ' three is kept.
        Assert.Equal({"DE", "DE", "DE", "DE"}, ML("GlaetteMLSprachinseln", New List(Of String) From {"DE", "EN", "EN", "DE"}, "DE"))
        Assert.Equal({"DE", "EN", "EN", "EN", "DE"}, ML("GlaetteMLSprachinseln", New List(Of String) From {"DE", "EN", "EN", "EN", "DE"}, "DE"))
        ' a block reaching into a quote loses its words outside the quote
        Assert.Equal({"DE", "DE", "EN", "EN", "DE"}, ML("KorrigiereMLAnfuehrungsGrenzen", "Er sagte " & Auf & "Hello world" & Zu & " laut", New List(Of String) From {"DE", "EN", "EN", "EN", "DE"}, "DE"))
        ' the quoted words take the language found for the quotation
        Assert.Equal({"DE", "DE", "EN", "EN", "EN", "EN", "EN", "DE"}, ML("KorrigiereMLZitatEnde", "Sie sagte " & Auf & "the end of the story" & Zu & " dann", Enumerable.Repeat("DE", 8).ToList(), "DE"))
    End Sub

    <Fact>
    Public Sub ArchivInfo_SeitenzahlUndLesezeichen()
        NeuerArbeitsordner()
        Einstellung("myScannerSelected", True)
        Dim datei = Function(name As String) Path.Combine("C:\LISA6\Archiv", name)
        Dim text = "Eins ist da. Zwei ist da. Drei ist da. Vier ist da. Fünf ist da."
        File.WriteAllText(datei("a.txt"), text)
        ' Three pages and a bookmark far beyond the five sentences.
        File.WriteAllText(datei("a.info"), "Seiten=3" & vbCrLf & "SeitenStartSaetze=0;2;4" & vbCrLf & "LesezeichenSatz=500")
        ' The pauses give the files different write times. The list announces them as 1, 2 and 3
        ' in the order a, b, c.
        Threading.Thread.Sleep(50)
        File.WriteAllText(datei("b.txt"), text)   ' no .info: one page
        Threading.Thread.Sleep(50)
        File.WriteAllText(datei("c.txt"), text)
        ' A page count that is not a number is announced as 0 pages.
        File.WriteAllText(datei("c.info"), "Seiten=drei")
        Using f As New Form1(), log As New Sprachlog()
            Rufe(f, "Form1_Load", f, EventArgs.Empty)
            Dim seiten = Function(nr As Integer, anzahl As Integer) Systemtexte.MSG_ARCHIVE_FILE_PAGES.Replace("{file}", nr.ToString()).Replace("{pages}", anzahl.ToString())
            Rufe(f, "ProcessCmdKey", New Message(), Keys.Home)
            Assert.True(log.WarteAuf(seiten(1, 3)))
            Rufe(f, "ProcessCmdKey", New Message(), Keys.Down)
            Assert.True(log.WarteAuf(seiten(2, 1)))
            Rufe(f, "ProcessCmdKey", New Message(), Keys.Down)
            Assert.True(log.WarteAuf(seiten(3, 0)))
            ' a bookmark past the end: the last sentence, three back
            Rufe(f, "LadeDateiInReader", datei("a.txt"))
            ' Worked: the bookmark 500 is held at the last sentence, 4, and three back gives 1.
            Assert.Equal(1, CInt(Feld(f, "aktuellerSatzIndex")))
            Assert.Equal({0, 2, 4}, CType(Feld(f, "seitenStartSaetze"), List(Of Integer)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub DemoZeit_AbgelaufenOderUhrZurueckgestellt_Beendet()
        NeuerArbeitsordner()
        Using f As New Form1(), log As New Sprachlog()
            ' Last valid start yesterday, end one second ago: the demo has expired.
            SetzeFeld(f, "letzterGueltigerStart", Date.Now.AddDays(-1))
            SetzeFeld(f, "demoEnde", Date.Now.AddSeconds(-1))
            Assert.False(CBool(Rufe(f, "PruefeDemoZeit")))
            Assert.Contains(Systemtexte.MSG_DEMO_EXPIRED, log.Text)
            SetzeFeld(f, "demoEnde", Date.Now.AddDays(20))
            ' Twenty days remain, but the last valid start lies an hour ahead, so the clock counts
            ' as set back.
            SetzeFeld(f, "letzterGueltigerStart", Date.Now.AddHours(1))
            Assert.False(CBool(Rufe(f, "PruefeDemoZeit")))
            Assert.Contains(Systemtexte.MSG_DATE_TIME_INVALID, log.Text)
        End Using
    End Sub

End Class
