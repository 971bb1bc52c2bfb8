' Builds the client-side script and markup that the webmail pages use to drive three editor
' choices, and reads a few site settings. EditorSelection picks a branch in each Editor_ function.
' Editor_ScriptIncludes and Editor_PreloadScripts emit tags for the page, Editor_TinyMCE_Library
' emits the tinymce.init call, and Editor_GetValue and Editor_SetValue emit statements that move
' content between a script variable and the editor. The FreeTextBox statements call functions that
' Editor_FTB_Library defines, so that library has to be on the page first. The remaining functions
' read registry and option values, the computer name and long file names.
Imports System.Configuration
Imports System.Security
Imports System.Security.Principal
Imports System.Web.HttpContext
Imports CylaTia.Administration
Imports CylaTia.Enterprise
Imports System.Data.SqlClient
Imports System.Web.HttpApplicationState
Imports System.Runtime.InteropServices
Imports System.Web

Imports System.ComponentModel
Imports System.Timers

Imports System.Text.RegularExpressions
Imports CylaTia.Administration.modTypes

Imports System.IO

Imports System.Drawing
Imports System.Web.HttpServerUtility
Imports System.Web.HttpRequest

Namespace WebMail
Public Module Configuration

  ''' <summary>
  ''' Both declarations bind the ANSI ("A") entry points, so strings cross as single-byte text;
  ''' ShellExecute returns a value above 32 on success.
  ''' </summary>
  Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
  ''' <summary>
  ''' GetComputerName fills lpBuffer and, on return, sets nSize to the number of characters written,
  ''' which GetNodeName relies on.
  ''' </summary>
  Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

  ''' <summary>
  ''' The numeric values are what callers store and compare; Text is the only plain-text choice, as
  ''' EditorIsHTMLCapable shows.
  ''' </summary>
  Public Enum EditorSelection
    [FreeTextBox] = 0
    [Text] = 1
    [TinyMCE] = 2
  End Enum

  Public Function EditorIsHTMLCapable(ByVal SelectedEditor As EditorSelection) As Boolean
    Return (SelectedEditor = EditorSelection.FreeTextBox) Or (SelectedEditor = EditorSelection.TinyMCE)
  End Function

  Function GetNodeName() As String
    Dim lSize As Integer, lpBuff As String

    ' A 41-character buffer of spaces leaves room for the name; if the call fails, the function
    ' returns "".
    lpBuff = Space(41)
    lSize = Len(lpBuff)
    If (GetComputerName(lpBuff, lSize) <> 0) Then
      ' lSize now holds the name length, so Left drops the trailing spaces and terminator; a
      ' 6-character name gives exactly those 6 characters.
      GetNodeName = Left(lpBuff, lSize)
    Else
      GetNodeName = ""
    End If
  End Function


  Function GetMaxContacts() As Integer
    ' The value defaults to 0 when absent; any value of 10 or less, including that default,
    ' becomes 1000, so 50 stays 50 but 5 becomes 1000.
    GetMaxContacts = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Max Contacts", 0, "")
    If GetMaxContacts <= 10 Then
      GetMaxContacts = 1000
    End If
  End Function

  Function IsTinyMCEAvailable(ByVal PhysicalRoot As String) As Boolean
    ' The check is only that the Editor\TinyMCE folder exists under the given physical root, not
    ' that its scripts are present.
    Dim sTinyMCEPath As String = PhysicalRoot & "\Editor\TinyMCE"

    Return System.IO.Directory.Exists(sTinyMCEPath)
  End Function

  Public Function IsRTL(ByVal sLang As String) As Boolean
    Dim sRTLLanguages As String

    sRTLLanguages = Administration.Options.GetOptionString("RTL Languages", "", "", "WebMail")
    ' Appending a comma to both sides lets the last entry match, case-insensitively. With "he,ar"
    ' the test looks for "ar," in "he,ar,". An empty language is not RTL.
    If sLang <> "" AndAlso InStr(sRTLLanguages & ",", sLang & ",", CompareMethod.Text) > 0 Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Returns only the tinymce.init(...) statement, with no script tags, so the caller must place it
  ''' in a script and load tinymce.min.js first (see Editor_ScriptIncludes). Every setting line ends
  ''' in a comma and the final toolbar line does not, so new settings belong before the toolbar.
  ''' </summary>
  Function Editor_TinyMCE_Library(ByRef oServer As HttpServerUtility, _
                                  ByRef oRequest As HttpRequest, _
                                  Optional ByVal Selector As String = "textarea", _
                                  Optional ByVal sLang As String = "", _
                                  Optional ByVal bShowMenu As Boolean = False, _
                                  Optional ByVal bShowStatus As Boolean = False, _
                                  Optional ByVal iDefaultFontSize As Integer = 12, _
                                  Optional ByVal sDefaultFont As String = "", _
                                  Optional ByVal sOnSetupCallback As String = "", _
                                  Optional ByVal sOnReadyCallback As String = "", _
                                  Optional ByVal lRTLInEditor As Long = 0, _
                                  Optional ByVal PasteWebKitStyles As Long = 1 _
                                  ) As String
    Dim sScript As String = ""
    Dim sTinyMCELang As String

    sScript = "tinymce.init({" & vbCrLf
    sScript &= "    selector: """ & Selector & """," & vbCrLf
    sScript &= "    theme: ""modern""," & vbCrLf
    sScript &= "    resize: false," & vbCrLf
    sScript &= "    browser_spellcheck: true," & vbCrLf
    sScript &= "    entity_encoding: ""named""," & vbCrLf

    sScript &= "    extended_valid_elements: ""img[class|originalsrc|src|border=0|alt|title|hspace|vspace|width|height|align|onmouseover|onmouseout|name]""," & vbCrLf
    sScript &= "    entities: ""160,nbsp,162,cent,8364,euro,163,pound""," & vbCrLf

    ' Only the value 1, the default, adds paste_webkit_styles; 0 or any other number leaves
    ' TinyMCE's own default.
    If PasteWebKitStyles = 1 Then
      sScript &= "    paste_webkit_styles: ""all""," & vbCrLf
    End If

    sScript &= "    paste_retain_style_properties: ""all""," & vbCrLf

    ' Ensure spans with colors are retained (fails WC3 validation)
    sScript &= "    paste_word_valid_elements: ""b,strong,i,em,h1,h2,u,p,ol,ul,li,a[href],span,color,font-size,font-color,font-family,mark,table,tr,td""," & vbCrLf

    ' Paste images as inline (base64)
    sScript &= "    paste_data_images: true," & vbCrLf

    ' Enable context menu on right click
    sScript &= "    contextmenu: ""link image inserttable | cell row column deletetable | cut copy paste""," & vbCrLf

    ' Do not change relative URLs to full paths (or anything else)
    sScript &= "    relative_urls: false," & vbCrLf
    sScript &= "    remove_script_host: false," & vbCrLf

    ' Direction comes from the site's RTL language list through IsRTL, independent of
    ' lRTLInEditor.
    If CylaTia.WebMail.Configuration.IsRTL(sLang) Then
      sScript &= "    directionality: 'rtl'," & vbCrLf
    End If

    ' Both branches force a div root block; only when lRTLInEditor is not 1 are font family and
    ' size attached to it. "Arial" and 12 give the style 'font-family: Arial; font-size: 12pt;',
    ' and an empty font gives 'font-size: 12pt;'.
    If lRTLInEditor = 1 Then
      sScript &= "    forced_root_block: 'div'," & vbCrLf
    Else
      sScript &= "    forced_root_block: 'div'," & vbCrLf

      If Not String.IsNullOrEmpty(sDefaultFont) Then
        sDefaultFont = "font-family: " & sDefaultFont & "; "
      Else
        sDefaultFont = ""
      End If

      sScript &= "    forced_root_block_attrs: {'style': '" & sDefaultFont & "font-size: " & iDefaultFontSize & "pt;'}," & vbCrLf
    End If
    sScript &= "    fontsize_formats: '8pt 9pt 10pt 11pt 12pt 14pt 16pt 18pt 20pt 22pt 24pt 26pt 28pt 36pt 48pt 72pt'," & vbCrLf

    If bShowMenu = False Then
      sScript &= "    menubar: false," & vbCrLf
    End If
    If bShowStatus = False Then
      sScript &= "    statusbar: false," & vbCrLf
    End If

    ' An empty sLang skips the language setting, and so does a code whose langs file is missing,
    ' which leaves TinyMCE in its built-in English.
    If String.IsNullOrEmpty(sLang) = False Then
      sTinyMCELang = Editor_TinyMCE_GetLangageCode(sLang, oRequest.PhysicalApplicationPath & "\Editor\TinyMCE\langs")
      If String.IsNullOrEmpty(sTinyMCELang) = False Then
        sScript &= "    language: """ & sTinyMCELang & """," & vbCrLf
      End If
    End If

    ' sOnReadyCallback is inserted as the body of a function that receives the editor as inst, so
    ' it may refer to inst directly.
    If String.IsNullOrEmpty(sOnReadyCallback) = False Then
      ' This is the tinymce instance ID set when using jquery selector (resorting to the global setup function above is not good enough).
      sScript &= "           init_instance_callback: function (inst) {" & sOnReadyCallback & "}," & vbCrLf
    End If

    sScript &= "    setup: function(ed)" & vbCrLf
    sScript &= "    {" & vbCrLf
    sScript &= "        ed.on('init', function()" & vbCrLf
    sScript &= "        {" & vbCrLf
    ' sOnSetupCallback runs inside the editor's init event, once the editor has been created.
    If String.IsNullOrEmpty(sOnSetupCallback) = False Then
      sScript &= "           " & sOnSetupCallback & vbCrLf
    End If
    sScript &= "        });" & vbCrLf
    ' We need to capture any key press events.
    sScript &= "       ed.on('keyup', function(e) {" & vbCrLf
    sScript &= "        if (typeof NotifyTextChanged === ""function"") {NotifyTextChanged();}"
    sScript &= "       });" & vbCrLf
    ' We need to capture any  paste events.
    sScript &= "       ed.on('paste', function(e) {" & vbCrLf
    sScript &= "        if (typeof NotifyTextChanged === ""function"") {NotifyTextChanged();}"
    sScript &= "       });" & vbCrLf
    ' We need to capture any  cut events.
    sScript &= "       ed.on('cut', function(e) {" & vbCrLf
    sScript &= "        if (typeof NotifyTextChanged === ""function"") {NotifyTextChanged();}"
    sScript &= "       });" & vbCrLf
    sScript &= "    }," & vbCrLf

    sScript &= "    plugins: 'advlist autolink directionality lists link image charmap print preview anchor searchreplace visualblocks code fullscreen insertdatetime media table paste textcolor'," & vbCrLf

    sScript &= "    toolbar: """
    sScript &= "link image | bold italic forecolor backcolor styleselect fontselect fontsizeselect | alignleft aligncenter alignright alignjustify | bullist numlist outdent indent | table | removeformat code"
    ' Any nonzero lRTLInEditor adds the ltr/rtl buttons, whereas the root-block choice above tests
    ' for exactly 1, so a value of 2 gets both the buttons and the font style.
    If lRTLInEditor Then
      sScript &= " | ltr rtl"
    End If
    sScript &= """" & vbCrLf

    sScript &= "});" & vbCrLf

    Return sScript
  End Function

  ''' <summary>
  ''' With bJSLoad true it returns one jQuery $.getScript call for sVirtualPath &amp; sScript:
  ''' "/webmail" and "/Editor/x.js" give $.getScript('/webmail/Editor/x.js',...).
  ''' Editor_TinyMCE_Preload uses only this form.
  ''' </summary>
  Private Function TinyMCE_IncludeScript(sScript As String, sVirtualPath As String, Optional bJSLoad As Boolean = True) As String
    Dim s As String = sScript

    If bJSLoad Then
      s = "$.getScript('" & sVirtualPath & s & "',function(){});" & vbCrLf
    Else
      s = "<script  src=""" & sVirtualPath & "/Editor/tinymce/plugins/advlist/plugin.min.js"" defer></script>" & vbCrLf
    End If

    Return s
  End Function
  ''' <summary>
  ''' Emits a script block defining TinyMCE_Preload, which fetches the modern theme and each plugin
  ''' in the init list except directionality. It then schedules that function 5000 ms after document
  ''' ready, so the fetches begin well after the page has loaded. jQuery must be on the page.
  ''' </summary>
  Function Editor_TinyMCE_Preload(sVirtualPath As String) As String
    Dim sScript As String = ""
    sScript &= "<script type=""text/javascript"">" & vbCrLf
    sScript &= "function TinyMCE_Preload()" & vbCrLf
    sScript &= "{" & vbCrLf

    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/advlist/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/themes/modern/theme.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/link/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/image/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/print/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/lists/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/charmap/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/autolink/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/preview/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/anchor/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/searchreplace/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/visualblocks/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/code/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/fullscreen/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/insertdatetime/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/media/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/table/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/paste/plugin.min.js", sVirtualPath)
    sScript &= TinyMCE_IncludeScript("/Editor/tinymce/plugins/textcolor/plugin.min.js", sVirtualPath)

    sScript &= "}" & vbCrLf

      sScript &= "$(document).ready(function() {" & vbCrLf
      sScript &= "window.setTimeout(function(){TinyMCE_Preload();}, 5000);" & vbCrLf
      sScript &= "});" & vbCrLf

      sScript &= "</script>"
    Return sScript
  End Function

  ''' <summary>
  ''' Emits a bare block that resizes the editor with id ControlName to fill a page variable named
  ''' container. The new height is the container's height minus the summed outer heights of the
  ''' siblings of .mce-edit-area, so 500 minus 40 and 30 gives 430.
  ''' </summary>
  Public Function Editor_TinyMCE_SetHeight(ByVal ControlName As String, ByVal bMenu As Boolean, ByVal bStatusBar As Boolean) As String
    Dim sScript As String = ""
    sScript &= "{" & vbCrLf
    sScript &= "  var __resizeTinyMCE = function()" & vbCrLf
    sScript &= "  {" & vbCrLf
    sScript &= "    try" & vbCrLf
    sScript &= "    {" & vbCrLf

    sScript &= "      var tmce = tinymce.get('" & ControlName & "');" & vbCrLf
    sScript &= "      if (tmce)" & vbCrLf
    sScript &= "      {" & vbCrLf

    sScript &= "        var nonEditHeight = 0;" & vbCrLf
    sScript &= "        $('.mce-edit-area').siblings().each(function()" & vbCrLf
    sScript &= "        {" & vbCrLf
    sScript &= "          nonEditHeight += $(this).outerHeight();" & vbCrLf
    sScript &= "        });" & vbCrLf
    sScript &= "        var mce_EditorEntryAreaHeight = container.offsetHeight - nonEditHeight;" & vbCrLf
    sScript &= "        tmce.theme.resizeTo(container.offsetWidth, mce_EditorEntryAreaHeight);" & vbCrLf

    sScript &= "      }" & vbCrLf
    sScript &= "    }" & vbCrLf
    ' Any error, including tinymce or container not being defined, is swallowed by this catch.
    sScript &= "    catch(ex){};" & vbCrLf
    sScript &= "  };" & vbCrLf
    ' The resize runs twice at once and again after 100 ms, so a measurement taken before the
    ' layout settles is redone.
    sScript &= "  __resizeTinyMCE();" & vbCrLf
    sScript &= "  __resizeTinyMCE();" & vbCrLf
    sScript &= "  setTimeout(__resizeTinyMCE, 100);" & vbCrLf
    sScript &= "}" & vbCrLf

    Return sScript
  End Function

  ''' <summary>
  ''' Maps a webmail language code, case-insensitively, to a TinyMCE language file name; unlisted
  ''' codes pass through unchanged, so "de" stays "de". EN maps to "", so no language file is
  ''' requested.
  ''' </summary>
  Function Editor_TinyMCE_GetLangageCode(ByVal sMELangCode As String, Optional sLanguageRoot As String = "") As String
    Dim sFilename As String
    Select Case UCase(sMELangCode)
      Case "EN"
        sFilename = ""
      Case "FR"
        sFilename = "fr_FR"
      Case "HU"
        sFilename = "hu_HU"
      Case "PT"
        sFilename = "pt_PT"
      Case "PT_BR"
        sFilename = "pt_BR"
      Case "KO"
        sFilename = "ko_KR"
      Case "TR"
        sFilename = "tr_TR"
      Case "ZH"
        sFilename = "zh_CN"
      Case "ZH_TW"
        sFilename = "zh_TW"
      Case Else
        sFilename = sMELangCode
    End Select
    ' The existence check runs only when a root folder is given. With "fr" and a root, the result
    ' is "fr_FR" only if <root>\fr_FR.js exists, otherwise "". Two-part codes here use an
    ' underscore (PT_BR), unlike the hyphen in Editor_FTB_GetLangageCode.
    If (String.IsNullOrEmpty(sLanguageRoot) = False) And (String.IsNullOrEmpty(sFilename) = False) Then
      ' Check to see if the file exists
      If FileExists(sLanguageRoot & "\" & sFilename & ".js") = False Then
        sFilename = ""
      End If
    End If
    Return sFilename
  End Function

  ''' <summary>
  ''' Maps to FreeTextBox culture names; unlike the TinyMCE mapping, every unlisted code, including
  ''' an empty one, falls back to "en-US".
  ''' </summary>
  Function Editor_FTB_GetLangageCode(ByVal sMELangCode As String) As String
    Select Case UCase(sMELangCode)
      Case "EN"
        Editor_FTB_GetLangageCode = "en-US"
      Case "DA"
        Editor_FTB_GetLangageCode = "da-DK"
      Case "DE"
        Editor_FTB_GetLangageCode = "de-DE"
      Case "ES"
        Editor_FTB_GetLangageCode = "es-ES"
      Case "FR"
        Editor_FTB_GetLangageCode = "fr-FR"
      Case "HU"
        Editor_FTB_GetLangageCode = "hu-HU"
      Case "IT"
        Editor_FTB_GetLangageCode = "it-IT"
      Case "NL"
        Editor_FTB_GetLangageCode = "nl-NL"
      Case "PL"
        Editor_FTB_GetLangageCode = "pl-PL"
      Case "PT"
        Editor_FTB_GetLangageCode = "pt-PT"
      Case "PT-BR"
        Editor_FTB_GetLangageCode = "pt-BR"
      Case "RU"
        Editor_FTB_GetLangageCode = "ru-RU"
      Case "EL"
        Editor_FTB_GetLangageCode = "el-GR"
      Case "JA"
        Editor_FTB_GetLangageCode = "ja-JP"
      Case "KO"
        Editor_FTB_GetLangageCode = "ko-KR"
      Case "TR"
        Editor_FTB_GetLangageCode = "tr-TR"
      Case "ZH"
        Editor_FTB_GetLangageCode = "zh-CN"
      Case "ZH-TW"
        Editor_FTB_GetLangageCode = "zh-TW"
      Case Else
        Editor_FTB_GetLangageCode = "en-US"
    End Select
  End Function

  ''' <summary>
  ''' Returns three script functions with no script tags. FTB_CommitData copies the design iframe's
  ''' body HTML into the element with the given id, ME_FTB_SetHTML sets content through FTB_API, and
  ''' ME_FTB_GetHTML reads that element's value, or '' when the element is absent.
  ''' </summary>
  Function Editor_FTB_Library() As String
    Dim sScript As String = ""

    sScript &= "function FTB_CommitData(ftbId)" & vbCrLf
    sScript &= "{" & vbCrLf
    sScript &= "    var iframe=document.getElementById(ftbId + '_designEditor');" & vbCrLf
    sScript &= "    var currentEdit='';" & vbCrLf
    ' The three branches try contentDocument, then contentWindow.document, then iframe.document,
    ' whichever the browser provides.
    sScript &= "    if (iframe.contentDocument)" & vbCrLf
    sScript &= "    {" & vbCrLf
    sScript &= "	    currentEdit = iframe.contentDocument.body.innerHTML; " & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "    else if (iframe.contentWindow)" & vbCrLf
    sScript &= "    { " & vbCrLf
    sScript &= "	    currentEdit = iframe.contentWindow.document.body.innerHTML; " & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "    else if (iframe.document)" & vbCrLf
    sScript &= "    {" & vbCrLf
    sScript &= "	    currentEdit = iframe.document.body.innerHTML; " & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "    document.getElementById(ftbId).value = currentEdit;" & vbCrLf
    sScript &= "}" & vbCrLf

    ' Set the HTML for the editor WITHOUT triggering a keyup change flag
    sScript &= "function ME_FTB_SetHTML(ftbID, HTML)" & vbCrLf
    sScript &= "{" & vbCrLf
    sScript &= "    if (window.FTB_API)" & vbCrLf
    sScript &= "    {" & vbCrLf
    ' If FTB_API exists but has no entry for ftbID, the function returns without retrying.
    sScript &= "        if (window.FTB_API[ftbID])" & vbCrLf
    sScript &= "        {" & vbCrLf
    sScript &= "            window.FTB_API[ftbID].SetHtml(HTML);" & vbCrLf
    sScript &= "            return 1;" & vbCrLf
    sScript &= "        }" & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "    else" & vbCrLf
    sScript &= "    {" & vbCrLf
    ' While FTB_API is not set, this retries every 1000 ms with the same arguments, passed as
    ' values, not spliced into code. The function only returns 1 once the instance's SetHtml has run.
    sScript &= "        window.setTimeout(function () { ME_FTB_SetHTML(ftbID, HTML); }, 1000);" & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "}" & vbCrLf

    ' Get the HTML for the editor
    sScript &= "function ME_FTB_GetHTML(ftbID)" & vbCrLf
    sScript &= "{" & vbCrLf
    sScript &= "    var  oText = document.getElementById(ftbID);" & vbCrLf
    sScript &= "    if (oText)" & vbCrLf
    sScript &= "    {" & vbCrLf
    sScript &= "        return oText.value;" & vbCrLf
    sScript &= "    }" & vbCrLf
    sScript &= "    return '';" & vbCrLf
    sScript &= "}" & vbCrLf

    Return sScript
  End Function
  ''' <summary>
  ''' Returns a statement assigning the current editor content to the script variable sVariableName.
  ''' InstanceName selects the element ids: "Identity" and "Signature" each have their own pair, and
  ''' anything else, including "", means the message body.
  ''' </summary>
  Function Editor_GetValue(ByVal SelectedEditor As EditorSelection, ByVal sVariableName As String, Optional InstanceName As String = "") As String
    Dim sEditor As String = ""
    Dim sEditorText As String = ""
    Dim sScript As String = ""


    Select Case InstanceName
      Case "Identity"
        sEditor = "ftbIdentitySignatureText"
        sEditorText = "txtIdentitySignatureText"
      Case "Signature"
        sEditor = "ftbSignatureText"
        sEditorText = "txtSignatureText"
      Case Else
        sEditor = "freeTextBox"
        sEditorText = "txtMsgBody"
    End Select

    Select Case SelectedEditor
      Case EditorSelection.FreeTextBox
        ' FreeTextBox content is first committed from its iframe, then stored in sBody, which is
        ' not declared with var and so becomes a page global. Its temp_href attributes are then
        ' stripped, so '<a temp_href="x" href="y">' becomes '<a href="y">'.
        sScript &= "if (FTB_CommitData) {" & vbCrLf
        sScript &= "FTB_CommitData('" & sEditor & "');" & vbCrLf
        sScript &= "}" & vbCrLf
        sScript &= "sBody = document.getElementById('" & sEditor & "').value;" & vbCrLf
        sScript &= sVariableName & " = sBody.replace(/\s*temp_href=\""[^\""]+\""/g, """");" & vbCrLf
      Case EditorSelection.TinyMCE
        sScript &= sVariableName & " = tinymce.get('" & sEditorText & "').getContent();" & vbCrLf
      Case Else ' Editor_Selection.Text
        sScript &= sVariableName & " = document.getElementById('" & sEditorText & "').value;" & vbCrLf
    End Select
    Return sScript
  End Function
  ''' <summary>
  ''' Only TinyMCE needs head tags, the library and an override stylesheet; the other editors get
  ''' "". These tags must come before the tinymce.init script from Editor_TinyMCE_Library.
  ''' </summary>
  Function Editor_ScriptIncludes(ByVal SelectedEditor As EditorSelection, ByVal sVirtualPath As String) As String
    Dim sScript As String = ""
    Select Case SelectedEditor
      Case EditorSelection.TinyMCE
        sScript &= "<script type=""text/javascript"" src=""" & sVirtualPath & "/Editor/tinymce/tinymce.min.js""></script>" & vbCrLf
        sScript &= "<link rel=""stylesheet"" type=""text/css"" href=""" & sVirtualPath & "/Editor/tinymce/override.css""></link>" & vbCrLf
    End Select
    Return sScript
  End Function
  ''' <summary>
  ''' Only TinyMCE has a preload script; the other choices return "".
  ''' </summary>
  Function Editor_PreloadScripts(ByVal SelectedEditor As EditorSelection, ByVal sVirtualPath As String) As String
    Dim sScript As String = ""
    Select Case SelectedEditor
      Case EditorSelection.TinyMCE
        sScript &= Editor_TinyMCE_Preload(sVirtualPath)
    End Select
    Return sScript
  End Function
  ''' <summary>
  ''' sVariableName is spliced in as a script expression as it stands, so it can be a variable name
  ''' or any expression; the empty case is described below. FreeTextBox goes through ME_FTB_SetHTML,
  ''' which retries until FTB_API exists.
  ''' </summary>
  Function Editor_SetValue(ByVal SelectedEditor As EditorSelection, ByVal sVariableName As String, _
                          Optional ByVal sValue As String = "", _
                          Optional ByVal InstanceName As String = "") As String
    Dim sEditor As String = ""
    Dim sEditorText As String = ""
    Dim sScript As String = ""

    Dim sText As String = sVariableName
    If String.IsNullOrEmpty(sVariableName) Then
      ' An empty variable name means sValue is used as a single-quoted script literal instead,
      ' its quotes and line breaks escaped. For example, "Hi" gives setContent('Hi').
      sText = "'" & System.Web.HttpUtility.JavaScriptStringEncode(sValue) & "'"
    End If

    Select Case InstanceName
      Case "Identity"
        sEditor = "ftbIdentitySignatureText"
        sEditorText = "txtIdentitySignatureText"
      Case "Signature"
        sEditor = "ftbSignatureText"
        sEditorText = "txtSignatureText"
      Case Else
        sEditor = "freeTextBox"
        sEditorText = "txtMsgBody"
    End Select

    Select Case SelectedEditor
      Case EditorSelection.FreeTextBox
        sScript &= "ME_FTB_SetHTML('" & sEditor & "'," & sText & ");" & vbCrLf
      Case EditorSelection.TinyMCE
        sScript &= "tinymce.get('" & sEditorText & "').setContent(" & sText & ");" & vbCrLf
      Case Else ' Editor_Selection.Text
        sScript &= "window.document.getElementById('" & sEditorText & "').value = " & sText & ";" & vbCrLf
    End Select
    Return sScript
  End Function

  Function GetMaxImportContacts() As Integer
    ' Same rule as GetMaxContacts, applied to the "Max Import Contacts" value: 10 or less, or
    ' absent, gives 1000.
    GetMaxImportContacts = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Max Import Contacts", 0, "")
    If GetMaxImportContacts <= 10 Then
      GetMaxImportContacts = 1000
    End If
  End Function

  ''' <summary>
  ''' Expands an 8.3 path one component at a time through Dir. The search for "\" starts at 4 to
  ''' skip a drive root like "C:\", and the appended "\" lets the last component be handled.
  ''' "C:\PROGRA~1\X" gives "C:\Program Files\X" when both exist; any missing component returns "".
  ''' </summary>
  Function GetLongFilename(ByVal sShortName As String) As String
    Dim iSlashPos As Short
    Dim sLongName As String
    Dim sDirectory As String

    sDirectory = ""
    sLongName = ""
    sShortName = sShortName & "\"
    iSlashPos = InStr(4, sShortName, "\")
    Do While iSlashPos
      sLongName = Dir(Left(sShortName, iSlashPos - 1), FileAttribute.Hidden Or _
      FileAttribute.System Or _
      FileAttribute.Directory)
      If sLongName = "" Then
        GetLongFilename = ""
        Exit Function
      End If
      sDirectory = sDirectory & "\" & sLongName
      iSlashPos = InStr(iSlashPos + 1, sShortName, "\")
    Loop
    ' Left(..., 2) restores the drive letter and colon, since sDirectory holds only the
    ' "\"-prefixed long names.
    sDirectory = Left(sShortName, 2) & sDirectory
    GetLongFilename = sDirectory
  End Function

  Function LaunchDocument(ByRef DocumentName As String) As Integer
    ' Asks the shell to run the document's registered "open" action and returns ShellExecute's
    ' code as it stands.
    LaunchDocument = ShellExecute(0, "open", DocumentName, 0, 0, SW_SHOWNORMAL)
  End Function

  Function GetDLLDirectory() As String

    ' An error in the registry read is swallowed, and the function then returns Nothing.
    On Error Resume Next

    Return GetRegistryString(regkey_CylaTia, regkey_ApplicationDirectory)
  End Function
End Module
End Namespace
