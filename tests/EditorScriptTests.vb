Imports CylaTia.WebMail.Configuration

Public Class EditorScriptTests
    <Fact>
    Public Sub EditorScriptsAddressTheChosenEditor()
        ' And evaluates both calls, so both editors must be HTML capable.
        Assert.True(EditorIsHTMLCapable(EditorSelection.TinyMCE) And EditorIsHTMLCapable(EditorSelection.FreeTextBox))
        Assert.False(EditorIsHTMLCapable(EditorSelection.Text))
        ' Script paths are built under the given application root.
        Assert.Contains("src=""/wm/Editor/tinymce/tinymce.min.js""", Editor_ScriptIncludes(EditorSelection.TinyMCE, "/wm"))
        Assert.Contains("$.getScript('/wm/Editor/tinymce/plugins/paste/plugin.min.js',", Editor_PreloadScripts(EditorSelection.TinyMCE, "/wm"))
        ' The field name goes between "txt" and "Text" to form the element id; the result is one
        ' statement ending in CRLF.
        Assert.Equal("s = tinymce.get('txtSignatureText').getContent();" & vbCrLf, Editor_GetValue(EditorSelection.TinyMCE, "s", "Signature"))
        Assert.Contains("FTB_CommitData('freeTextBox');", Editor_GetValue(EditorSelection.FreeTextBox, "s"))
        Assert.Equal("window.document.getElementById('txtIdentitySignatureText').value = s;" & vbCrLf, Editor_SetValue(EditorSelection.Text, "s", "", "Identity"))
        ' With an empty variable name the literal value is passed instead.
        Assert.Equal("ME_FTB_SetHTML('freeTextBox','Hi');" & vbCrLf, Editor_SetValue(EditorSelection.FreeTextBox, "", "Hi"))
        ' A value with a quote and a line break stays one script string.
        Assert.Equal("tinymce.get('txtSignatureText').setContent('Jo\u0027s\r\ndesk');" & vbCrLf, Editor_SetValue(EditorSelection.TinyMCE, "", "Jo's" & vbCrLf & "desk", "Signature"))
        ' The FreeTextBox helper waits for an editor not yet there, then calls itself with the same values.
        Dim sHelpers As String = Editor_FTB_Library()
        Assert.Contains("if (window.FTB_API)", sHelpers)
        ' While FTB_API is missing the helper retries after 1000 ms.
        Assert.Contains("window.setTimeout(function () { ME_FTB_SetHTML(ftbID, HTML); }, 1000);", sHelpers)
        Assert.Contains("tinymce.get('Body')", Editor_TinyMCE_SetHeight("Body", False, False))
    End Sub

    <Fact>
    Public Sub LanguageCodesMapToEditorFiles()
        ' A new temporary folder, so the first check finds no editor files.
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Assert.False(IsTinyMCEAvailable(sRoot))
        Directory.CreateDirectory(Path.Combine(sRoot, "Editor", "TinyMCE", "langs"))
        File.WriteAllText(Path.Combine(sRoot, "Editor", "TinyMCE", "langs", "fr_FR.js"), "")
        Assert.True(IsTinyMCEAvailable(sRoot))
        Dim sLangs As String = sRoot & "\Editor\TinyMCE\langs"
        ' "fr" maps to the language file name found in the folder.
        Assert.Equal("fr_FR", Editor_TinyMCE_GetLangageCode("fr", sLangs))
        ' Codes with no matching file give "".
        Assert.Equal("", Editor_TinyMCE_GetLangageCode("de", sLangs) & Editor_TinyMCE_GetLangageCode("EN", sLangs))
        ' With no folder given, the code comes back unchanged.
        Assert.Equal("de", Editor_TinyMCE_GetLangageCode("de"))
        ' FreeTextBox codes get an upper-case region; an empty code falls back to en-US.
        Assert.Equal("pt-BR", Editor_FTB_GetLangageCode("pt-br"))
        Assert.Equal("en-US", Editor_FTB_GetLangageCode(""))
    End Sub
End Class
