' Speech-related helpers of the main form: resetting the reading position, pausing or resuming
' reading, spelling the last word, announcing date, time and page orientation, guessing the
' language of texts, and picking a synthesizer voice for a language code. Every language guess
' counts whole-word hits from lists of frequent words per language code.
' BestimmeSpracheUltraPräzise falls back to "DE", BestimmeMLSprache returns an empty string when
' unsure, and ErmittleSatzSpracheVorlaeufig keeps a given base language unless one language
' clearly leads. ErmittleMLWortSprachen slides a five-word window over a sentence to give each
' word a code. WaehleStimmeNachCulture and AktualisiereSprachParameter configure the shared
' synthesizer before anything is spoken.
Imports LISA6.Dokumentenbehandlung
Imports LISA6.Lautsprache
Imports LISA6.Navigation
Imports LISA6.OcrZentrale
Imports LISA6.SchriftGenerator
Imports LISA6.StrukturierteInhalte
Imports LISA6.LISA6
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Moves the reading position back to the first word of the first sentence, offset 0 in the
    ''' text box. The highlight start and length are set to -1, a value no real range can have, so
    ''' no earlier highlight stays recorded.
    ''' </summary>
    Private Sub ResetNavigationsMarken()
        aktuellerSatzIndex = 0
        wortIndexImSatz = 0
        satzStartInRTB = 0
        letzterHighlightStart = -1
        letzteHighlightLaenge = -1
    End Sub

    ''' <summary>
    ''' Only reading mode is paused: the mode becomes Stoppmodus, the status label shows the pause
    ''' text and the archive bookmark is updated. Any other mode, system mode included, resumes
    ''' through StarteLesen.
    ''' </summary>
    Private Sub TogglePause()
        If aktuellerModus = ProgrammModus.Vorlesemodus Then
            aktuellerModus = ProgrammModus.Stoppmodus
            lbMode.Text = Systemtexte.STATUS_PAUSE
            AktualisiereArchivLesezeichen()
        Else
            StarteLesen()
        End If
    End Sub

    ''' <summary>
    ''' Spells letztesWort letter by letter and does nothing when that word is Nothing or empty.
    ''' Volume and rate are refreshed first, then the rate is overridden, so the two steps must stay
    ''' in this order.
    ''' </summary>
    Private Sub BuchstabiereWort()
        If Not String.IsNullOrEmpty(letztesWort) Then
            AktualisiereSprachParameter()
            aktuellerModus = ProgrammModus.Systemmodus
            ' The spelling rate is two steps above the slider, capped at 10. For example, slider 4
            ' gives 6, and slider 9 gives Min(11, 10) = 10.
            synthesizer.Rate = Math.Min(tbSpeed.Value + 2, 10)

            ' The voice follows the detected language code, so the letters are pronounced in that
            ' language.
            WaehleStimmeNachCulture(erkannteSpracheKuerzel)

            ' Every character, including spaces and punctuation, becomes its own asynchronous
            ' prompt. SpeakAsync returns at once and queues the prompts, so the letters are spoken
            ' in order as separate utterances.
            For Each c As Char In letztesWort.ToCharArray()
                synthesizer.SpeakAsync(c.ToString())
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills the placeholders of the date-time message, formatted in lisaUICulture. "dddd" and
    ''' "MMMM" give the full weekday and month names, and "dd", "HH" and "mm" give two-digit day,
    ''' 24-hour hour and minute. For example, 9:05 yields "09" and "05".
    ''' </summary>
    Private Sub SageDatumUndZeit()
        Dim dat As DateTime = DateTime.Now
        SageSystemMeldung(Systemtexte.MSG_DATE_TIME.Replace("{weekday}", dat.ToString("dddd", lisaUICulture)).Replace("{day}", dat.ToString("dd", lisaUICulture)).Replace("{month}", dat.ToString("MMMM", lisaUICulture)).Replace("{hour}", dat.ToString("HH", lisaUICulture)).Replace("{minute}", dat.ToString("mm", lisaUICulture)), False)
    End Sub

    ''' <summary>
    ''' Maps the rotation stored by the last orientation check to a spoken message. A rotation other
    ''' than the four listed ones falls to the unknown-orientation text.
    ''' </summary>
    Private Sub SageBlattlageAn()
        Dim meldung As String = ""
        Select Case letzteRotation
            Case Windows.Graphics.Imaging.BitmapRotation.None
                meldung = Systemtexte.MSG_ORIENTATION_CORRECT
            Case Windows.Graphics.Imaging.BitmapRotation.Clockwise180Degrees
                meldung = Systemtexte.MSG_ORIENTATION_UPSIDE_DOWN
            Case Windows.Graphics.Imaging.BitmapRotation.Clockwise90Degrees
                meldung = Systemtexte.MSG_ORIENTATION_90
            Case Windows.Graphics.Imaging.BitmapRotation.Clockwise270Degrees
                meldung = Systemtexte.MSG_ORIENTATION_270
            Case Else
                meldung = Systemtexte.MSG_ORIENTATION_UNKNOWN
        End Select
        SageSystemMeldung(meldung, False)
    End Sub

#Region "language detection"
    ' === Erweiterte Sprache-Bestimmungsfunktionen ===
    Private Function BestimmeSpracheUltraPräzise(text As String, microsoftTag As String) As String
        ' Blank text, or text shorter than 8 characters, returns "DE" without scoring. Otherwise
        ' each language code gets the number of whole-word hits from its list, the language named
        ' by the tag gets a bonus, and the highest total wins.
        If String.IsNullOrWhiteSpace(text) OrElse text.Length < 8 Then Return "DE"

        ' ToLower without an argument uses the current culture, and the word lists are all lower
        ' case.
        Dim textLower = text.ToLower()

        ' === Spracherkennung über häufige Wörter ===
        Dim sprachen As New Dictionary(Of String, String()) From {
        {"DE", {
            "der", "die", "das", "den", "dem", "des", "ein", "eine", "einer", "einem", "einen",
            "und", "oder", "aber", "ist", "sind", "war", "waren", "mit", "auf", "für", "von", "zu", "im", "am",
            "nicht", "wir", "wird", "werden", "wieder", "dass", "wenn", "dann", "auch", "noch", "kann", "soll"
        }},
        {"EN", {
            "the", "and", "this", "that", "these", "those", "is", "are", "was", "were", "with", "for", "from",
            "to", "of", "in", "on", "at", "by", "you", "your", "we", "our", "they", "their", "would", "could",
            "should", "have", "has", "not", "more", "about", "which", "when", "then"
        }},
        {"FR", {
            "le", "la", "les", "un", "une", "des", "et", "est", "sont", "avec", "pour", "dans", "de", "du", "au",
            "aux", "sur", "par", "je", "vous", "nous", "ils", "elles", "pas", "plus", "que", "qui", "comme", "mais",
            "aussi", "très", "tres", "bien", "bonjour", "aujourd'hui"
        }},
        {"TR", {
            "bir", "ve", "bu", "şu", "su", "çok", "cok", "için", "icin", "ile", "ama",
            "de", "da", "daha", "ben", "sen", "biz", "siz", "onlar", "var", "yok", "olan", "olarak",
            "bugün", "bugun", "burada", "merhaba", "oldu", "olduğumuz", "oldugumuz", "gibi", "sonra", "önce", "once"
        }},
        {"IT", {
            "il", "lo", "la", "i", "gli", "le", "un", "uno", "una", "e", "di", "del", "della", "con", "per", "che",
            "sono", "siamo", "è", "era", "in", "su", "da", "non", "anche", "questo", "questa", "come", "molto", "qui",
            "tutti", "buongiorno", "oggi"
        }},
        {"ES", {
            "el", "la", "los", "las", "un", "una", "y", "de", "del", "en", "con", "para", "que", "por",
            "su", "sus", "es", "son", "como", "pero", "no", "más", "mas", "muy", "también", "tambien",
            "nosotros", "usted", "ustedes", "estar", "tener", "hoy", "gracias", "buenos"
        }},
        {"PT", {
            "o", "a", "os", "as", "um", "uma", "e", "de", "do", "da", "dos", "das", "em", "no", "na",
            "nos", "nas", "para", "com", "que", "por", "é", "são", "sao", "não", "nao", "mais", "muito",
            "também", "tambem", "como", "hoje", "obrigado", "obrigada", "nós", "vocês", "voces"
        }},
        {"NL", {
            "de", "het", "een", "en", "is", "zijn", "van", "met", "voor", "niet", "op", "in", "aan",
            "bij", "door", "dat", "dit", "wij", "jij", "u", "zij", "hun", "ook", "maar", "nog",
            "meer", "hier", "vandaag", "goed", "dag", "goedemorgen"
        }},
        {"PL", {
            "i", "oraz", "jest", "są", "sa", "nie", "na", "w", "z", "do", "dla", "od", "po", "przez",
            "że", "ze", "to", "ten", "ta", "te", "jak", "ale", "też", "tez", "więcej", "wiecej",
            "my", "wy", "oni", "one", "dzisiaj", "dzień", "dzien", "dobry", "który", "ktory",
            "która", "ktora", "które", "ktore", "był", "byl", "była", "byla", "byli", "bardzo",
            "jeszcze", "zawsze", "nigdy", "przed", "potem", "ponieważ", "poniewaz", "może", "moze", "można", "mozna"
        }},
        {"CS", {
            "a", "je", "jsou", "se", "že", "ze", "na", "v", "ve", "do", "pro", "z", "od", "po",
            "s", "to", "ten", "ta", "ty", "jak", "ale", "také", "take", "více", "vice", "my",
            "vy", "oni", "dnes", "dobrý", "dobry", "den"
        }},
        {"DA", {
            "og", "en", "et", "den", "det", "de", "er", "var", "med", "for", "fra", "på", "pa",
            "i", "til", "af", "som", "ikke", "men", "også", "ogsa", "mere", "vi", "du", "her",
            "dag", "god", "morgen"
        }},
        {"SV", {
            "och", "en", "ett", "den", "det", "de", "är", "ar", "var", "med", "för", "for", "från", "fran",
            "på", "pa", "i", "till", "av", "som", "inte", "men", "också", "ocksa", "mer", "vi",
            "du", "ni", "här", "idag", "dag", "god", "morgon"
        }}
    }

        ' Bewertung je Sprache über die Treffer der häufigen Wörter
        Dim bewertungen As Dictionary(Of String, Integer) = sprachen.ToDictionary(Function(k) k.Key,
            Function(kvp)
                ' One word can count for several languages. For example, "de" is listed under FR,
                ' TR, ES, PT, NL, DA and SV, so each of them scores for it.
                Dim score As Integer = 0
                For Each wort In kvp.Value
                    ' Doubled braces in the interpolated string produce a literal \p{L}. The
                    ' lookarounds require that no letter comes directly before or after the match,
                    ' so "die" is not counted inside "dieser", while accented letters still count
                    ' as letters. Escape makes every list entry match literally.
                    score += System.Text.RegularExpressions.Regex.Matches(textLower, $"(?<!\p{{L}}){System.Text.RegularExpressions.Regex.Escape(wort)}(?!\p{{L}})").Count
                Next
                Return score
            End Function)

        ' Microsoft-Tag-Bonus
        Dim tagSprache = microsoftTag.Split("-"c)(0).ToUpper()
        ' The tag's part before the first hyphen, in upper case, gets +3 when it is one of the
        ' keys. For example, "fr-FR" gives "FR", while an empty tag yields "" and gets no bonus.
        ' microsoftTag must not be Nothing.
        If bewertungen.ContainsKey(tagSprache) Then bewertungen(tagSprache) += 3

        ' Sprache mit dem höchsten Score bestimmen
        Dim bester = bewertungen.OrderByDescending(Function(x) x.Value).First()
        ' For example, a text with "the" twice and the tag "de-DE" scores EN 2 and DE 0 + 3 = 3,
        ' so "DE" wins. On a tie, OrderByDescending keeps the dictionary's enumeration order. A
        ' top score of 0, meaning no hits and no bonus, also returns "DE".
        Return If(bester.Value > 0, bester.Key, "DE")
    End Function

    ''' <summary>
    ''' Returns "" for blank text or when the best language has fewer than two word hits. It is used
    ''' by ErmittleMLWortSprachen for each short window.
    ''' </summary>
    Private Function BestimmeMLSprache(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' The PL list here lacks several words of the PL list in BestimmeSpracheUltraPräzise, so
        ' Polish can score lower here than there.
        Dim satz As String = text.ToLower()

        ' Schritt 1: Häufigkeitswörter aus Listen abgleichen
        Dim sprachen As New Dictionary(Of String, String()) From {
                {"DE", {"der", "die", "das", "den", "dem", "des", "ein", "eine", "einer", "einem", "einen", "und", "oder", "aber", "ist", "sind", "war", "waren", "mit", "auf", "für", "von", "zu", "im", "am", "nicht", "wir", "wird", "werden", "wieder", "dass", "wenn", "dann", "auch", "noch", "kann", "soll"}},
                {"EN", {"the", "and", "this", "that", "these", "those", "is", "are", "was", "were", "with", "for", "from", "to", "of", "in", "on", "at", "by", "you", "your", "we", "our", "they", "their", "would", "could", "should", "have", "has", "not", "more", "about", "which", "when", "then"}},
                {"FR", {"le", "la", "les", "un", "une", "des", "et", "est", "sont", "avec", "pour", "dans", "de", "du", "au", "aux", "sur", "par", "je", "vous", "nous", "ils", "elles", "pas", "plus", "que", "qui", "comme", "mais", "aussi", "très", "tres", "bien", "bonjour", "aujourd'hui"}},
                {"TR", {"bir", "ve", "bu", "şu", "su", "çok", "cok", "için", "icin", "ile", "ama", "de", "da", "daha", "ben", "sen", "biz", "siz", "onlar", "var", "yok", "olan", "olarak", "bugün", "bugun", "burada", "merhaba", "oldu", "olduğumuz", "oldugumuz", "gibi", "sonra", "önce", "once"}},
                {"IT", {"il", "lo", "la", "i", "gli", "le", "un", "uno", "una", "e", "di", "del", "della", "con", "per", "che", "sono", "siamo", "è", "era", "in", "su", "da", "non", "anche", "questo", "questa", "come", "molto", "qui", "tutti", "buongiorno", "oggi"}},
                {"ES", {"el", "la", "los", "las", "un", "una", "y", "de", "del", "en", "con", "para", "que", "por", "su", "sus", "es", "son", "como", "pero", "no", "más", "mas", "muy", "también", "tambien", "nosotros", "usted", "ustedes", "estar", "tener", "hoy", "gracias", "buenos"}},
                {"PT", {"o", "a", "os", "as", "um", "uma", "e", "de", "do", "da", "dos", "das", "em", "no", "na", "nos", "nas", "para", "com", "que", "por", "é", "são", "sao", "não", "nao", "mais", "muito", "também", "tambem", "como", "hoje", "obrigado", "obrigada", "nós", "vocês", "voces"}},
                {"NL", {"de", "het", "een", "en", "is", "zijn", "van", "met", "voor", "niet", "op", "in", "aan", "bij", "door", "dat", "dit", "wij", "jij", "u", "zij", "hun", "ook", "maar", "nog", "meer", "hier", "vandaag", "goed", "dag", "goedemorgen"}},
                {"PL", {"i", "oraz", "jest", "są", "sa", "nie", "na", "w", "z", "do", "dla", "od", "po", "przez", "że", "ze", "to", "ten", "ta", "te", "jak", "ale", "też", "tez", "więcej", "wiecej", "my", "wy", "oni", "one", "dzisiaj", "dzień", "dzien", "dobry"}},
                {"CS", {"a", "je", "jsou", "se", "že", "ze", "na", "v", "ve", "do", "pro", "z", "od", "po", "s", "to", "ten", "ta", "ty", "jak", "ale", "také", "take", "více", "vice", "my", "vy", "oni", "dnes", "dobrý", "dobry", "den"}},
                {"DA", {"og", "en", "et", "den", "det", "de", "er", "var", "med", "for", "fra", "på", "pa", "i", "til", "af", "som", "ikke", "men", "også", "ogsa", "mere", "vi", "du", "her", "dag", "god", "morgen"}},
                {"SV", {"och", "en", "ett", "den", "det", "de", "är", "ar", "var", "med", "för", "for", "från", "fran", "på", "pa", "i", "till", "av", "som", "inte", "men", "också", "ocksa", "mer", "vi", "du", "ni", "här", "idag", "dag", "god", "morgon"}}
            }

        ' The empty string stays the result unless some language scores above zero.
        Dim erkannteSprache As String = ""
        Dim besterScore As Integer = 0
        ' Because the comparison is strictly greater, a later language with an equal score does
        ' not replace the earlier one.
        For Each kvp In sprachen
            Dim score As Integer = 0
            For Each wort In kvp.Value
                score += System.Text.RegularExpressions.Regex.Matches(satz, "(?<!\p{L})" & System.Text.RegularExpressions.Regex.Escape(wort) & "(?!\p{L})").Count
            Next
            ' Wähle Sprache mit höchstem Score
            If score > besterScore Then
                besterScore = score
                erkannteSprache = kvp.Key
            End If
        Next

        ' Wenn keine klare Tendenz, gib leeren String zurück
        If besterScore < 2 Then Return ""

        ' This line is reached only when the best language had at least two hits. For example,
        ' "the cat" gives EN a score of 1 and returns "".
        Return erkannteSprache
    End Function

    ''' <summary>
    ''' Holds the winning language code and the best and second-best hit counts for one sentence.
    ''' The defaults "unknown", 0 and 0 are what a blank sentence returns.
    ''' </summary>
    Private Class SprachBewertung
        Public Sprache As String
        Public BesterScore As Integer
        Public ZweiterScore As Integer

        Public Sub New()
            Sprache = "unknown"
            BesterScore = 0
            ZweiterScore = 0
        End Sub
    End Class
    ''' <summary>
    ''' Scores all languages like the functions above, but keeps the runner-up score as well, so
    ''' IstSatzSpracheKlar can judge how clear the lead is.
    ''' </summary>
    Private Function BewerteSatzSprache(text As String) As SprachBewertung
        Dim bewertung As New SprachBewertung()

        ' Blank text returns the default object, which IstSatzSpracheKlar rejects because its best
        ' score is 0.
        If String.IsNullOrWhiteSpace(text) Then Return bewertung

        Dim satz As String = text.ToLower()

        ' Sprachdefinitionen
        Dim sprachen As New Dictionary(Of String, String()) From {
            {"DE", {"der", "die", "das", "den", "dem", "des", "ein", "eine", "einer", "einem", "einen",
                   "und", "oder", "aber", "ist", "sind", "war", "waren", "mit", "auf", "für", "von", "zu", "im", "am",
                   "nicht", "wir", "wird", "werden", "wieder", "dass", "wenn", "dann", "auch", "noch", "kann", "soll"}},
            {"EN", {"the", "and", "this", "that", "these", "those", "is", "are", "was", "were", "with", "for", "from",
                   "to", "of", "in", "on", "at", "by", "you", "your", "we", "our", "they", "their", "would", "could",
                   "should", "have", "has", "not", "more", "about", "which", "when", "then"}},
            {"FR", {"le", "la", "les", "un", "une", "des", "et", "est", "sont", "avec", "pour", "dans", "de", "du", "au",
                   "aux", "sur", "par", "je", "vous", "nous", "ils", "elles", "pas", "plus", "que", "qui", "comme", "mais",
                   "aussi", "très", "tres", "bien", "bonjour", "aujourd'hui"}},
            {"TR", {"bir", "ve", "bu", "şu", "su", "çok", "cok", "için", "icin", "ile", "ama",
                   "de", "da", "daha", "ben", "sen", "biz", "siz", "onlar", "var", "yok", "olan", "olarak",
                   "bugün", "bugun", "burada", "merhaba", "oldu", "olduğumuz", "oldugumuz", "gibi", "sonra", "önce", "once"}},
            {"IT", {"il", "lo", "la", "i", "gli", "le", "un", "uno", "una", "e", "di", "del", "della", "con", "per", "che",
                   "sono", "siamo", "è", "era", "in", "su", "da", "non", "anche", "questo", "questa", "come", "molto", "qui",
                   "tutti", "buongiorno", "oggi"}},
            {"ES", {"el", "la", "los", "las", "un", "una", "y", "de", "del", "en", "con", "para", "que", "por",
                   "su", "sus", "es", "son", "como", "pero", "no", "más", "mas", "muy", "también", "tambien",
                   "nosotros", "usted", "ustedes", "estar", "tener", "hoy", "gracias", "buenos"}},
            {"PT", {"o", "a", "os", "as", "um", "uma", "e", "de", "do", "da", "dos", "das", "em", "no", "na",
                   "nos", "nas", "para", "com", "que", "por", "é", "são", "sao", "não", "nao", "mais", "muito",
                   "também", "tambem", "como", "hoje", "obrigado", "obrigada", "nós", "vocês", "voces"}},
            {"NL", {"de", "het", "een", "en", "is", "zijn", "van", "met", "voor", "niet", "op", "in", "aan",
                   "bij", "door", "dat", "dit", "wij", "jij", "u", "zij", "hun", "ook", "maar", "nog",
                   "meer", "hier", "vandaag", "goed", "dag", "goedemorgen"}},
            {"PL", {"i", "oraz", "jest", "są", "sa", "nie", "na", "w", "z", "do", "dla", "od", "po", "przez",
                   "że", "ze", "to", "ten", "ta", "te", "jak", "ale", "też", "tez", "więcej", "wiecej",
                   "my", "wy", "oni", "one", "dzisiaj", "dzień", "dzien", "dobry"}},
            {"CS", {"a", "je", "jsou", "se", "že", "ze", "na", "v", "ve", "do", "pro", "z", "od", "po",
                   "s", "to", "ten", "ta", "ty", "jak", "ale", "také", "take", "více", "vice", "my",
                   "vy", "oni", "dnes", "dobrý", "dobry", "den"}},
            {"DA", {"og", "en", "et", "den", "det", "de", "er", "var", "med", "for", "fra", "på", "pa",
                   "i", "til", "af", "som", "ikke", "men", "også", "ogsa", "mere", "vi", "du", "her",
                   "dag", "god", "morgen"}},
            {"SV", {"och", "en", "ett", "den", "det", "de", "är", "ar", "var", "med", "för", "for", "från", "fran",
                   "på", "pa", "i", "till", "av", "som", "inte", "men", "också", "ocksa", "mer", "vi",
                   "du", "ni", "här", "idag", "dag", "god", "morgon"}}
        }

        Dim scores As New Dictionary(Of String, Integer)

        ' Bewertung durchführen
        For Each kvp In sprachen
            ' The loop below counts the matches of each list word in the lowered sentence, using
            ' letter lookarounds rather than \b.
            Dim score As Integer = 0
            For Each wort In kvp.Value
                ' Regex-escape das Wort für sichere Verwendung in Regex
                Dim escapedWort = System.Text.RegularExpressions.Regex.Escape(wort.ToLower())

                ' Verwende Lookarounds statt \b für bessere Unicode-Unterstützung
                Dim wortMatches = System.Text.RegularExpressions.Regex.Matches(satz,
            "(?<!\p{L})" & escapedWort & "(?!\p{L})")

                ' Repeated words count each time. For example, "the" three times adds 3.
                score += wortMatches.Count
            Next
            ' Every language code gets an entry, even with a score of 0, so the sorted list below
            ' has one item per language.
            scores(kvp.Key) = score
        Next

        ' Top 2 Sprachen ermitteln
        Dim sortierteScores = scores.OrderByDescending(Function(x) x.Value).ToList()

        ' Ties keep the dictionary's enumeration order, so the second score can equal the best
        ' one.
        If sortierteScores.Count > 0 Then
            bewertung.Sprache = sortierteScores(0).Key
            bewertung.BesterScore = sortierteScores(0).Value
        End If

        If sortierteScores.Count > 1 Then
            bewertung.ZweiterScore = sortierteScores(1).Value
        End If

        Return bewertung
    End Function

    ''' <summary>
    ''' For example, best 6 and second 4 gives 6 &gt;= 6.0, which is clear. Best 5 and second 4
    ''' gives 5 &lt; 6.0, which is not clear. Best 4 and second 0 is clear, and any best below 4 is
    ''' not. Multiplying by 1.5 makes this a Double comparison.
    ''' </summary>
    Private Function IstSatzSpracheKlar(bewertung As SprachBewertung) As Boolean
        ' Sprache ist klar wenn:
        ' 1. Mindestens 4 erkannte Wörter
        ' 2. Bester Score ist deutlich höher als zweiter
        ' 3. Oder nur eine Sprache hat Wörter

        If bewertung Is Nothing Then Return False

        ' Mindestens 4 Wörter erkannt
        If bewertung.BesterScore < 4 Then Return False

        ' Wenn nur eine Sprache hat Treffer
        If bewertung.ZweiterScore <= 0 Then Return True

        ' Bester Score ist mindestens 1.5-fach so hoch wie zweitbester
        Return bewertung.BesterScore >= (bewertung.ZweiterScore * 1.5)
    End Function

    ''' <summary>
    ''' Returns the scored language only when IstSatzSpracheKlar accepts the result, and
    ''' grundSprache otherwise. Blank sentences score 0, so "unknown" is never returned.
    ''' </summary>
    Private Function ErmittleSatzSpracheVorlaeufig(satz As String, grundSprache As String) As String
        ' Satzbewertung durchführen
        Dim bewertung = BewerteSatzSprache(satz)

        ' Nur bei klarem Ergebnis anderen Sprachkuerzel zurückgeben
        If IstSatzSpracheKlar(bewertung) Then
            ' This value is a key of the language lists, such as "EN".
            Return bewertung.Sprache
        Else
            ' Grundsprache zurückgeben bei Unsicherheit
            Return grundSprache
        End If

    End Function

    ''' <summary>
    ''' Gives each word of the sentence a language code, or "--" when none could be found, in the
    ''' same order as the words. Words are runs of letters, digits and apostrophes between \b
    ''' boundaries; the listed umlauts are already letters in \p{L}. Each window of up to five words
    ''' starting at every word is classified by BestimmeMLSprache, and each word keeps the code that
    ''' the most windows covering it produced.
    ''' </summary>
    Private Function ErmittleMLWortSprachen(satz As String) As List(Of String)
        Dim worterMatches = System.Text.RegularExpressions.Regex.Matches(satz, "\b[\p{L}\p{N}ÄÖÜäöüß']+\b")
        Dim worter = worterMatches.Cast(Of System.Text.RegularExpressions.Match)().
                      Select(Function(m) m.Value).
                      ToArray()

        ' Wörterliste initialisieren
        Dim wörterMitLängerenKontexten As New List(Of Dictionary(Of String, Integer))()

        ' Jedes Wort initial keinen Kontext geben
        For i As Integer = 0 To worter.Length - 1
            ' One counter dictionary per word index, so index i always refers to worter(i).
            wörterMitLängerenKontexten.Add(New Dictionary(Of String, Integer)())
        Next

        ' Fenstergröße für Mehrwort-Analyse
        Dim analyseFensterGröße As Integer = 5

        ' Analysewortschritt: Gehe durch das Text-Array mit Fenster
        For startIndex As Integer = 0 To worter.Length - 1
            ' The loop stops once fewer than three words remain. For example, with 7 words the
            ' starts 0 to 4 give windows of 5, 5, 5, 4 and 3 words, and start 5 exits. Word 0 is
            ' then covered by one window and word 4 by five.
            Dim fensterWörter = worter.Skip(startIndex).Take(analyseFensterGröße).ToArray()

            ' Abbrechen wenn Fenster zu klein
            If fensterWörter.Length < 3 Then Exit For

            ' The words are rejoined with single spaces, so punctuation between them is not part
            ' of the window text.
            Dim fensterText = String.Join(" ", fensterWörter)
            ' An empty result, meaning fewer than two hits in this window, leaves the counters
            ' unchanged.
            Dim fensterSprache = BestimmeMLSprache(fensterText)

            ' Sprache auf alle Wörter im Fenster anwenden
            If fensterSprache <> "" Then
                For i As Integer = startIndex To startIndex + fensterWörter.Length - 1
                    ' Creates the counter for this language on its first vote, then adds one vote.
                    If Not wörterMitLängerenKontexten(i).ContainsKey(fensterSprache) Then
                        wörterMitLängerenKontexten(i)(fensterSprache) = 0
                    End If
                    wörterMitLängerenKontexten(i)(fensterSprache) += 1
                Next
            End If
        Next

        ' Finale Sprachen bestimmen: häufigste Sprache je Wort
        Dim finaleSprachen As New List(Of String)()

        ' The result has exactly one entry per word, so callers can pair it with the same word
        ' split.
        For i As Integer = 0 To worter.Length - 1
            ' Words covered by no classified window get the placeholder "--".
            If wörterMitLängerenKontexten(i).Count = 0 Then
                finaleSprachen.Add("--")  ' Keine Sprache bestimmbar
            Else
                ' Meiste erkannte Sprache auswählen
                finaleSprachen.Add(wörterMitLängerenKontexten(i).OrderByDescending(Function(x) x.Value).First().Key)
            End If
        Next

        ' A sentence without words returns an empty list.
        Return finaleSprachen
    End Function

    ''' <summary>
    ''' Splits text into sentences and returns an empty list for blank input.
    ''' </summary>
    Private Function ZerlegeMLText(text As String) As List(Of String)
        Dim sätze As New List(Of String)()

        If String.IsNullOrWhiteSpace(text) Then Return sätze

        ' Trennung nach Satzzeichen, optional gefolgt von Anführungszeichen
        Dim raw = System.Text.RegularExpressions.Regex.Split(text.Trim(), "(?<=[.!?])[\u0022\u201D\u201E]?\s+")

        ' The split happens after ".", "!" or "?" followed by whitespace. The end mark stays in
        ' its sentence because of the lookbehind. An optional straight, right or low double quote
        ' directly after the mark is part of the separator and is dropped. For example, "Hallo.
        ' Wie geht's?  Gut!" gives three sentences, while "3.5" is not split because no whitespace
        ' follows the dot.
        For Each s In raw
            Dim satz = s.Trim()
            If satz <> "" Then sätze.Add(satz)
        Next

        Return sätze
    End Function
#End Region
    ' Hilfsfunktionen für Voicewechsel und Parameteraktualisierung
    Private Sub WaehleStimmeNachCulture(lang As String)
        ' The preferred-voice map is looked up by the upper-case code. SelectVoice throws when the
        ' named voice cannot be selected, and the Catch then falls through to the search over
        ' installed voices.
        If BevorzugteStimmen.ContainsKey(lang.ToUpper) Then
            Try
                Dim stimmeName = BevorzugteStimmen(lang.ToUpper)
                synthesizer.SelectVoice(stimmeName)

                ' When SelectVoice succeeded, the installed voice of that name is looked up only
                ' to update the culture label and the selection list.
                Dim stimme = synthesizer.GetInstalledVoices().
            FirstOrDefault(Function(sv) sv.VoiceInfo.Name = stimmeName)

                If stimme IsNot Nothing Then
                    lblCulture.Text = stimme.VoiceInfo.Culture.Name

                    Dim kuerzel = stimme.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper()
                    ' The list entry is built in the same format as the list items, such as "FR |
                    ' X" for a voice named "Microsoft X Desktop". When no such entry exists,
                    ' IndexOf gives -1 and the selection is left as it is.
                    Dim anzeigeName = $"{kuerzel} | {stimme.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "")}"
                    Dim index = cbVoices.Items.IndexOf(anzeigeName)

                    If index >= 0 Then
                        ' The flag is True only while the index is set here, so code that runs
                        ' during the resulting selection-change event can tell this change from a
                        ' user choice.
                        stimmeProgrammgesteuert = True
                        cbVoices.SelectedIndex = index
                        stimmeProgrammgesteuert = False
                    End If
                End If
                ' Returns once SelectVoice succeeded, even if the voice was not found among the
                ' installed voices and no label was updated.
                Return
            Catch
                ' Bei Fehler mit der allgemeinen Stimmensuche fortfahren
            End Try
        End If

        ' Selects the first enabled installed voice whose culture has the same two-letter code. If
        ' none matches, the current voice and the labels stay unchanged. This path does not update
        ' lblCulture.
        For Each installierteStimme In synthesizer.GetInstalledVoices().Where(Function(sv) sv.Enabled)
            If installierteStimme.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper = lang.ToUpper Then
                synthesizer.SelectVoice(installierteStimme.VoiceInfo.Name)

                Dim kuerzel = installierteStimme.VoiceInfo.Culture.TwoLetterISOLanguageName.ToUpper()
                Dim anzeigeName = $"{kuerzel} | {installierteStimme.VoiceInfo.Name.Replace("Microsoft ", "").Replace(" Desktop", "")}"
                Dim index = cbVoices.Items.IndexOf(anzeigeName)

                ' Same guarded selection update as in the preferred-voice path.
                If index >= 0 Then
                    stimmeProgrammgesteuert = True
                    cbVoices.SelectedIndex = index
                    stimmeProgrammgesteuert = False
                End If
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' The volume is five times the slider, capped at 100. For example, 12 gives 60 and 25 gives
    ''' 125, which is capped to 100. The rate is taken from the speed slider unchanged.
    ''' </summary>
    Private Sub AktualisiereSprachParameter()
        synthesizer.Volume = Math.Min((tbVolume.Value * 5), 100)
        synthesizer.Rate = tbSpeed.Value
    End Sub

End Class
