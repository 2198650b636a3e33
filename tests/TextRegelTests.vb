''' <summary>The rules that reading rests on: sentence splitting and speech sections.</summary>
Public Class TextRegelTests

    Private Shared ReadOnly form As New Form1()

    Private Shared Function Saetze(text As String) As String()
        Return CType(Rufe(form, "ZerlegeSaetzeEinheitlich", text), String())
    End Function

    <Fact>
    Public Sub Saetze_TrennenNachSatzzeichenZitatUndDoppelpunkt()
        Assert.Empty(Saetze("   "))
        Assert.Equal({"Eins.", "Zwei?", "Drei!"}, Saetze(" Eins.  Zwei? Drei! "))
        ' after a closing quote that ends a sentence, when a capital or an opening quote follows
        Assert.Equal({"Er rief:", """Halt!""", "Dann ging er."}, Saetze("Er rief: ""Halt!"" Dann ging er."))
        ' no break inside a number
        Assert.Equal({"Es kostet 2.50 Euro."}, Saetze("Es kostet 2.50 Euro."))
    End Sub

    <Fact>
    Public Sub Sprechabschnitte_TrennenZitate_UndBehaltenPositionen()
        Dim text = "Er sagte: ""Good morning to you."" Dann ging er."
        Dim abschnitte = CType(Rufe(form, "ErzeugeSprechAbschnitte", text, 2, 100), IEnumerable).Cast(Of Object)().ToList()

        Dim texte = abschnitte.Select(Function(a) CStr(Eigenschaft(a, "Text"))).ToArray()
        Assert.Equal({"Er sagte:", "Good morning to you.", "Dann ging er."}, texte)
        Assert.Equal({False, True, False}, abschnitte.Select(Function(a) CBool(Eigenschaft(a, "IstZitat"))).ToArray())
        For Each a In abschnitte
            ' StartPosition is an offset into the document: basisStart plus the place in the text
            Assert.Equal(CStr(Eigenschaft(a, "Text")), text.Substring(CInt(Eigenschaft(a, "StartPosition")) - 100, CInt(Eigenschaft(a, "Laenge"))))
            Assert.Equal(2, CInt(Eigenschaft(a, "SeitenIndex")))
        Next
        Assert.Equal({0, 1, 2}, abschnitte.Select(Function(a) CInt(Eigenschaft(a, "SatzIndex"))).ToArray())
    End Sub

    <Fact>
    Public Sub Sprechabschnitte_ZitatUeberMehrereSaetze_BleibtZitat()
        Dim abschnitte = CType(Rufe(form, "ErzeugeSprechAbschnitte", ChrW(&H201E) & "Erster Satz. Zweiter Satz." & ChrW(&H201C) & " Ende.", 0, 0), IEnumerable).Cast(Of Object)().ToList()
        Assert.Equal({True, True, False}, abschnitte.Select(Function(a) CBool(Eigenschaft(a, "IstZitat"))).ToArray())
        Assert.Empty(CType(Rufe(form, "ErzeugeSprechAbschnitte", "  ", 0, 0), IEnumerable).Cast(Of Object)())
    End Sub

End Class
