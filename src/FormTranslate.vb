' Hosts an off-screen WebView2 that opens Google Translate for ZielSprache, types QuellText into
' the page's textarea and reads the rendered translation back into UebersetzterText, with
' DialogResult reporting success. The caller sets QuellText and ZielSprache before showing the
' dialog and reads UebersetzterText after it closes. Load initialises the browser and navigates,
' and the NavigationCompleted handler does the rest. A flag makes sure only one navigation injects
' text.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Public Class FormTranslate
    Public Property QuellText As String = ""
    Public Property UebersetzterText As String = ""
    Public Property ZielSprache As String = "de"

    ''' <summary>
    ''' Set once text is injected, so later navigations return at once and the no-textarea timeout
    ''' does not cancel a translation that is already running.
    ''' </summary>
    Private navigationWirdVerarbeitet As Boolean = False

    ''' <summary>
    ''' Created on the first call and reused by any later call.
    ''' </summary>
    Private webViewUmgebung As CoreWebView2Environment

    ''' <summary>
    ''' Returns True only when webTranslate.CoreWebView2 exists. It tries up to 10 times, 500 ms
    ''' apart. Only a COMException with HResult &amp;H800700AA is retried, and any other failure
    ''' returns False at once.
    ''' </summary>
    Private Async Function InitialisiereWebView2Async() As Task(Of Boolean)
        If webViewUmgebung Is Nothing Then
            Try
                Dim benutzerDatenOrdner = System.IO.Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "LISA6",
                    "WebView2")
                System.IO.Directory.CreateDirectory(benutzerDatenOrdner)
                webViewUmgebung = Await CoreWebView2Environment.CreateAsync(Nothing, benutzerDatenOrdner, Nothing)
            Catch
                Return False
            End Try
        End If

        For versuch As Integer = 1 To 10

            ' The awaits can outlast the form, so a closed form or control ends the attempts.
            If Me.IsDisposed OrElse webTranslate.IsDisposed Then Return False

            If webTranslate.CoreWebView2 IsNot Nothing Then
                Return True
            End If

            Try
                Await webTranslate.EnsureCoreWebView2Async(webViewUmgebung)
                Return webTranslate.CoreWebView2 IsNot Nothing
            Catch ex As COMException When (ex.HResult = &H800700AA)
                If versuch = 10 Then Return False
            Catch
                Return False
            End Try
            Await Task.Delay(500)
        Next

        Return False
    End Function

    Private Async Sub FormTranslate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ShowInTaskbar = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        ' Keeps the page loading invisibly while the dialog is shown modally.
        Me.Location = New Point(-32000, -32000)
        Dim webViewBereit As Boolean = Await InitialisiereWebView2Async()

        If webViewBereit = False Then
            UebersetzterText = ""
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return
        End If
        ' Attached only now, because CoreWebView2 is Nothing before initialisation.
        AddHandler webTranslate.CoreWebView2.NavigationCompleted, AddressOf webTranslate_NavigationCompleted
        ' The source language is left to automatic detection, and only the target code is escaped
        ' into the query.
        Dim url As String = "https://translate.google.com/?sl=auto&tl=" & Uri.EscapeDataString(ZielSprache) & "&op=translate"
        webTranslate.CoreWebView2.Navigate(url)
    End Sub

    Private Async Sub webTranslate_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If navigationWirdVerarbeitet Then Return

        Try
            ' Gives the page's scripts time to build the textarea after navigation completes.
            Await Task.Delay(1500)

            Dim textareaPresent As String = Await webTranslate.CoreWebView2.ExecuteScriptAsync("document.querySelector('textarea') !== null")
            ' ExecuteScriptAsync returns its result JSON-encoded, so "true" or "false" is
            ' deserialised here.
            Dim hatTextarea As Boolean = JsonSerializer.Deserialize(Of Boolean)(textareaPresent)

            ' Without the textarea, a visible form button is clicked and this handler waits for
            ' the next navigation. When none has filled in the text 10 s later (a failed
            ' navigation, or a click that does not navigate), the form closes as cancelled.
            If Not hatTextarea Then
                Await webTranslate.CoreWebView2.ExecuteScriptAsync(
                "var buttons=Array.from(document.querySelectorAll('button'));var b=buttons.find(x=>x.closest('form') && x.offsetParent!==null);if(b)b.click();")
                Await Task.Delay(10000)
                If navigationWirdVerarbeitet OrElse Me.IsDisposed OrElse Not Me.Visible Then Return
                UebersetzterText = ""
                Me.DialogResult = DialogResult.Cancel
                Me.Close()
                Return
            End If

            ' Checked again after the awaits, since another NavigationCompleted may have set the
            ' flag in the meantime.
            If navigationWirdVerarbeitet Then Return
            navigationWirdVerarbeitet = True

            ' Serialising gives a quoted, escaped JavaScript string literal, so quotes or newlines
            ' in the text cannot break the script. The native value setter plus a bubbling input
            ' event make the page register the change.
            Dim escapedText As String = JsonSerializer.Serialize(QuellText)
            Await webTranslate.CoreWebView2.ExecuteScriptAsync(
        "var t=document.querySelector('textarea'); if(t){var s=Object.getOwnPropertyDescriptor(HTMLTextAreaElement.prototype,'value').set; s.call(t," & escapedText & "); t.dispatchEvent(new Event('input',{bubbles:true}));}")

            Dim json As String = ""
            Dim result As String

            ' Polls up to 20 times, 500 ms apart. The loop stops early only once more than 10
            ' trimmed characters appear. A short result such as "Hallo" (5) therefore waits the
            ' full 10 s.
            For versuch As Integer = 1 To 20
                Await Task.Delay(500)
                ' Prefers visible elements carrying data-language-for-alternatives, joined by
                ' spaces, and falls back to the two span classes.
                json = Await webTranslate.CoreWebView2.ExecuteScriptAsync(
            "(function(){var blocks=Array.from(document.querySelectorAll('[data-language-for-alternatives]')).filter(e=>e.offsetParent!==null).map(e=>e.innerText.trim()).filter(t=>t!=='');if(blocks.length>0)return blocks.join(' ');var spans=Array.from(document.querySelectorAll('span.ryNqvb, span.HwtZe')).filter(e=>e.offsetParent!==null).map(e=>e.innerText.trim()).filter(t=>t!=='');return spans.join(' ');})()")

                Dim parsed = JsonSerializer.Deserialize(Of String)(json)

                If Not String.IsNullOrWhiteSpace(parsed) AndAlso parsed.Trim().Length > 10 Then
                    Exit For
                End If
            Next

            ' Uses the last poll even if it stayed at 10 characters or fewer. Only empty or
            ' whitespace counts as failure.
            result = JsonSerializer.Deserialize(Of String)(json)

            If String.IsNullOrWhiteSpace(result) Then
                UebersetzterText = ""
                Me.DialogResult = DialogResult.Cancel
            Else
                UebersetzterText = result
                Me.DialogResult = DialogResult.OK
            End If
            Me.Close()
        Catch
            UebersetzterText = ""
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End Try
    End Sub
End Class
