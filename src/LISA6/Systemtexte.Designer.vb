Namespace LISA6

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class Systemtexte

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LISA6.Systemtexte", GetType(Systemtexte).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property DIALOG_OPEN_TEXT_FILTER() As String
            Get
                Return ResourceManager.GetString("DIALOG_OPEN_TEXT_FILTER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DIALOG_OPEN_TEXT_TITLE() As String
            Get
                Return ResourceManager.GetString("DIALOG_OPEN_TEXT_TITLE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_ADF() As String
            Get
                Return ResourceManager.GetString("LABEL_ADF", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_CAMERA() As String
            Get
                Return ResourceManager.GetString("LABEL_CAMERA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_FONT_SIZE() As String
            Get
                Return ResourceManager.GetString("LABEL_FONT_SIZE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_PUNCTUATION() As String
            Get
                Return ResourceManager.GetString("LABEL_PUNCTUATION", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_SCANNER() As String
            Get
                Return ResourceManager.GetString("LABEL_SCANNER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_SPEED() As String
            Get
                Return ResourceManager.GetString("LABEL_SPEED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_TRANSLATE() As String
            Get
                Return ResourceManager.GetString("LABEL_TRANSLATE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LABEL_VOLUME() As String
            Get
                Return ResourceManager.GetString("LABEL_VOLUME", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ADF_AUTOMATIC() As String
            Get
                Return ResourceManager.GetString("MSG_ADF_AUTOMATIC", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ADF_STATE() As String
            Get
                Return ResourceManager.GetString("MSG_ADF_STATE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_APP_EXIT() As String
            Get
                Return ResourceManager.GetString("MSG_APP_EXIT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ARCHIVE_EMPTY() As String
            Get
                Return ResourceManager.GetString("MSG_ARCHIVE_EMPTY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ARCHIVE_FILE_PAGES() As String
            Get
                Return ResourceManager.GetString("MSG_ARCHIVE_FILE_PAGES", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_CAMERA() As String
            Get
                Return ResourceManager.GetString("MSG_CAMERA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DATE_TIME() As String
            Get
                Return ResourceManager.GetString("MSG_DATE_TIME", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DATE_TIME_INVALID() As String
            Get
                Return ResourceManager.GetString("MSG_DATE_TIME_INVALID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DELETE_CANCELLED() As String
            Get
                Return ResourceManager.GetString("MSG_DELETE_CANCELLED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DEMO_ACTIVE() As String
            Get
                Return ResourceManager.GetString("MSG_DEMO_ACTIVE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DEMO_ENDS_TODAY() As String
            Get
                Return ResourceManager.GetString("MSG_DEMO_ENDS_TODAY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DEMO_ENDS_TOMORROW() As String
            Get
                Return ResourceManager.GetString("MSG_DEMO_ENDS_TOMORROW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DEMO_EXPIRED() As String
            Get
                Return ResourceManager.GetString("MSG_DEMO_EXPIRED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DEMO_FIRST_START() As String
            Get
                Return ResourceManager.GetString("MSG_DEMO_FIRST_START", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DOCUMENT_END() As String
            Get
                Return ResourceManager.GetString("MSG_DOCUMENT_END", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DOCUMENT_LOADED_PAGE() As String
            Get
                Return ResourceManager.GetString("MSG_DOCUMENT_LOADED_PAGE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_DOCUMENT_LOADED_START() As String
            Get
                Return ResourceManager.GetString("MSG_DOCUMENT_LOADED_START", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FILE_DELETE_CONFIRM() As String
            Get
                Return ResourceManager.GetString("MSG_FILE_DELETE_CONFIRM", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FILE_DELETED_ARCHIVE_EMPTY() As String
            Get
                Return ResourceManager.GetString("MSG_FILE_DELETED_ARCHIVE_EMPTY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FILE_DELETED_NUMBER() As String
            Get
                Return ResourceManager.GetString("MSG_FILE_DELETED_NUMBER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FILE_LOAD_ERROR() As String
            Get
                Return ResourceManager.GetString("MSG_FILE_LOAD_ERROR", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FILE_LOADING() As String
            Get
                Return ResourceManager.GetString("MSG_FILE_LOADING", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FIRST_PAGE() As String
            Get
                Return ResourceManager.GetString("MSG_FIRST_PAGE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FLATBED() As String
            Get
                Return ResourceManager.GetString("MSG_FLATBED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FONT_SIZE_VALUE() As String
            Get
                Return ResourceManager.GetString("MSG_FONT_SIZE_VALUE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_FONT_VALUE() As String
            Get
                Return ResourceManager.GetString("MSG_FONT_VALUE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_GREETING_DAY() As String
            Get
                Return ResourceManager.GetString("MSG_GREETING_DAY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_GREETING_EVENING() As String
            Get
                Return ResourceManager.GetString("MSG_GREETING_EVENING", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_GREETING_MORNING() As String
            Get
                Return ResourceManager.GetString("MSG_GREETING_MORNING", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_GREETING_NIGHT() As String
            Get
                Return ResourceManager.GetString("MSG_GREETING_NIGHT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_GREETING_NOON() As String
            Get
                Return ResourceManager.GetString("MSG_GREETING_NOON", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_INSERT_BEFORE_PAGE() As String
            Get
                Return ResourceManager.GetString("MSG_INSERT_BEFORE_PAGE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LANGUAGE_VALUE() As String
            Get
                Return ResourceManager.GetString("MSG_LANGUAGE_VALUE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LAST_PAGE() As String
            Get
                Return ResourceManager.GetString("MSG_LAST_PAGE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_ACTIVATION_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_ACTIVATION_FAILED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_ACTIVATION_SUCCESS() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_ACTIVATION_SUCCESS", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_ACTIVE() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_ACTIVE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_CHECK_ERROR() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_CHECK_ERROR", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_INVALID() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_INVALID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_LICENSE_REQUIRED() As String
            Get
                Return ResourceManager.GetString("MSG_LICENSE_REQUIRED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_NO_CAMERA() As String
            Get
                Return ResourceManager.GetString("MSG_NO_CAMERA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_NO_READABLE_TEXT() As String
            Get
                Return ResourceManager.GetString("MSG_NO_READABLE_TEXT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_NO_TEXT_RECOGNIZED() As String
            Get
                Return ResourceManager.GetString("MSG_NO_TEXT_RECOGNIZED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_NO_TEXT_TO_SAVE() As String
            Get
                Return ResourceManager.GetString("MSG_NO_TEXT_TO_SAVE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_OCR_SOURCE_CAMERA() As String
            Get
                Return ResourceManager.GetString("MSG_OCR_SOURCE_CAMERA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_OCR_SOURCE_SCANNER() As String
            Get
                Return ResourceManager.GetString("MSG_OCR_SOURCE_SCANNER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ORIENTATION_270() As String
            Get
                Return ResourceManager.GetString("MSG_ORIENTATION_270", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ORIENTATION_90() As String
            Get
                Return ResourceManager.GetString("MSG_ORIENTATION_90", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ORIENTATION_CORRECT() As String
            Get
                Return ResourceManager.GetString("MSG_ORIENTATION_CORRECT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ORIENTATION_UNKNOWN() As String
            Get
                Return ResourceManager.GetString("MSG_ORIENTATION_UNKNOWN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_ORIENTATION_UPSIDE_DOWN() As String
            Get
                Return ResourceManager.GetString("MSG_ORIENTATION_UPSIDE_DOWN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PAGE_APPENDED() As String
            Get
                Return ResourceManager.GetString("MSG_PAGE_APPENDED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PAGE_DELETE_CONFIRM() As String
            Get
                Return ResourceManager.GetString("MSG_PAGE_DELETE_CONFIRM", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PAGE_DELETED() As String
            Get
                Return ResourceManager.GetString("MSG_PAGE_DELETED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PAGE_INSERTED() As String
            Get
                Return ResourceManager.GetString("MSG_PAGE_INSERTED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PAGE_NUMBER() As String
            Get
                Return ResourceManager.GetString("MSG_PAGE_NUMBER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PERCENT_ONLY() As String
            Get
                Return ResourceManager.GetString("MSG_PERCENT_ONLY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PUNCTUATION_OFF() As String
            Get
                Return ResourceManager.GetString("MSG_PUNCTUATION_OFF", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PUNCTUATION_ON() As String
            Get
                Return ResourceManager.GetString("MSG_PUNCTUATION_ON", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_PUNCTUATION_STATE() As String
            Get
                Return ResourceManager.GetString("MSG_PUNCTUATION_STATE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_RESTORE_SETTINGS() As String
            Get
                Return ResourceManager.GetString("MSG_RESTORE_SETTINGS", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_RESTORE_SETTINGS_PLACEHOLDER() As String
            Get
                Return ResourceManager.GetString("MSG_RESTORE_SETTINGS_PLACEHOLDER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_SCAN_ERROR() As String
            Get
                Return ResourceManager.GetString("MSG_SCAN_ERROR", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_SCANNER() As String
            Get
                Return ResourceManager.GetString("MSG_SCANNER", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_SOURCE_CAPTURE() As String
            Get
                Return ResourceManager.GetString("MSG_SOURCE_CAPTURE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_SPEED_VALUE() As String
            Get
                Return ResourceManager.GetString("MSG_SPEED_VALUE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TEXT_END() As String
            Get
                Return ResourceManager.GetString("MSG_TEXT_END", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TEXT_SAVED() As String
            Get
                Return ResourceManager.GetString("MSG_TEXT_SAVED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TEXT_START() As String
            Get
                Return ResourceManager.GetString("MSG_TEXT_START", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TRANSLATE_STATE() As String
            Get
                Return ResourceManager.GetString("MSG_TRANSLATE_STATE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TRANSLATING() As String
            Get
                Return ResourceManager.GetString("MSG_TRANSLATING", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_TRANSLATION_PROMPT() As String
            Get
                Return ResourceManager.GetString("MSG_TRANSLATION_PROMPT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_UNSAVED_SCAN_CONFIRM() As String
            Get
                Return ResourceManager.GetString("MSG_UNSAVED_SCAN_CONFIRM", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_UNSUPPORTED_FILE_FORMAT() As String
            Get
                Return ResourceManager.GetString("MSG_UNSUPPORTED_FILE_FORMAT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_VOICE_SELECTED() As String
            Get
                Return ResourceManager.GetString("MSG_VOICE_SELECTED", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_VOICE_UNAVAILABLE() As String
            Get
                Return ResourceManager.GetString("MSG_VOICE_UNAVAILABLE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MSG_VOLUME_PERCENT() As String
            Get
                Return ResourceManager.GetString("MSG_VOLUME_PERCENT", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_COLON() As String
            Get
                Return ResourceManager.GetString("PUNCT_COLON", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_COMMA() As String
            Get
                Return ResourceManager.GetString("PUNCT_COMMA", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_EXCLAMATION() As String
            Get
                Return ResourceManager.GetString("PUNCT_EXCLAMATION", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_PERIOD() As String
            Get
                Return ResourceManager.GetString("PUNCT_PERIOD", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_QUESTION() As String
            Get
                Return ResourceManager.GetString("PUNCT_QUESTION", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PUNCT_SEMICOLON() As String
            Get
                Return ResourceManager.GetString("PUNCT_SEMICOLON", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_ARCHIVE() As String
            Get
                Return ResourceManager.GetString("STATUS_ARCHIVE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_END() As String
            Get
                Return ResourceManager.GetString("STATUS_END", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_PAUSE() As String
            Get
                Return ResourceManager.GetString("STATUS_PAUSE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_READING() As String
            Get
                Return ResourceManager.GetString("STATUS_READING", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_READY() As String
            Get
                Return ResourceManager.GetString("STATUS_READY", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property STATUS_SCAN() As String
            Get
                Return ResourceManager.GetString("STATUS_SCAN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WINDOW_PREVIEW_TITLE() As String
            Get
                Return ResourceManager.GetString("WINDOW_PREVIEW_TITLE", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WORD_OFF() As String
            Get
                Return ResourceManager.GetString("WORD_OFF", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WORD_ON() As String
            Get
                Return ResourceManager.GetString("WORD_ON", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
