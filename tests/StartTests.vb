''' <summary>J1 start and J2 register dialog.</summary>
Public Class StartTests

    <Fact>
    Public Sub ErsterStart_SchreibtDemoZeitraum_UndBegruesst()
        ' The fresh folder and the deleted registry key make this run a first start.
        NeuerArbeitsordner()
        ' The default source is the camera, whose missing device would stop the test at a message.
        Einstellung("myScannerSelected", True)
        Using f As New Form1(), log As New Sprachlog()
            Rufe(f, "Form1_Load", f, EventArgs.Empty)

            ' The greeting is taken from the form itself, so the check does not depend on its
            ' wording.
            Dim gruss = CStr(Rufe(f, "GetLisaBegruessung"))
            Assert.True(log.WarteAuf(gruss))
            ' The first two lines of demo.dat must equal the DemoStart and DemoEnde registry
            ' values.
            Dim demo = File.ReadAllLines("C:\LISA6\demo.dat")
            Using key = Registry.CurrentUser.OpenSubKey("Software\LISA6")
                Assert.Equal("DemoStart=" & CStr(key.GetValue("DemoStart")), demo(0))
                Assert.Equal("DemoEnde=" & CStr(key.GetValue("DemoEnde")), demo(1))
            End Using
            ' The demo ends at the last tick of the day 30 days from today.
            Assert.Equal(Date.Today.AddDays(30).AddTicks(-1), CDate(Feld(f, "demoEnde")))

            Assert.True(CBool(Rufe(f, "PruefeDemoZeit")))
            Rufe(f, "SageDemoStatusBeimStart")
            ' With the end at the last tick of day 30, the start announcement says 29 days; only
            ' the text up to any further placeholder is compared.
            Assert.True(log.WarteAuf(Systemtexte.MSG_DEMO_ACTIVE.Replace("{days}", "29").Split("{"c)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Registrierung_SprichtLizenzcode_LeererCodeNichts_FalscherCodeAbgelehnt()
        NeuerArbeitsordner()
        Using r As New Register(), log As New Sprachlog()
            Rufe(r, "Register_Load", r, EventArgs.Empty)
            Dim lizenzCode = CStr(Eigenschaft(Feld(r, "tbLicCode"), "Text"))
            ' The licence code is L6 followed by four groups of four uppercase hex digits.
            Assert.Matches("^L6(-[0-9A-F]{4}){4}$", lizenzCode)
            Rufe(r, "Register_Shown", r, EventArgs.Empty)
            Assert.Contains(lizenzCode, log.Text)

            Dim eingabe = CType(Feld(r, "tbUnlockCode"), TextBox)
            ' An unlock code of only spaces shows no message and leaves the dialog open.
            eingabe.Text = "   "
            Assert.Equal("", FangeMeldung(Sub() Rufe(r, "btnRegOK_Click", r, EventArgs.Empty)))
            Assert.Equal(DialogResult.None, r.DialogResult)

            ' A malformed code brings the invalid-licence message and leaves the dialog open.
            eingabe.Text = "ul-abcdefg"
            Assert.Equal(Systemtexte.MSG_LICENSE_INVALID, FangeMeldung(Sub() Rufe(r, "btnRegOK_Click", r, EventArgs.Empty)))
            Assert.Equal(DialogResult.None, r.DialogResult)
            ' The ?. operator turns a missing key into Nothing, so no Licensed value may exist.
            Assert.Null(Registry.CurrentUser.OpenSubKey("Software\LISA6")?.GetValue("Licensed"))
        End Using
    End Sub

End Class
