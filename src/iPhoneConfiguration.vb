Imports System.IO
Imports System.Xml
Imports CylaTia.Administration
Imports CylaTia.Installation.AutodiscoverCustomisation

''' <summary>
''' Shared helpers with no instance state that run a two-step web flow. GetWebForm renders the form,
''' and HandleWebFormPostBack reads the posted answers and calls GetConfiguration. GetConfiguration
''' calls LoadConfiguration, which fills the template files with detected server settings.
''' GetConfiguration then keeps only the protocol sections the user chose and fills in the user's
''' own values. Settings are read from the registry on every property access, so a change to them
''' takes effect on the next request.
''' </summary>
Public Class iPhoneConfiguration
    ''' <summary>
    ''' True only when the stored value is exactly 1 and at least one of ActiveSync or CalDAV is
    ''' also switched on. Any other number, such as 2, reads as disabled.
    ''' </summary>
    Public Shared ReadOnly Property iPhoneConfigurationEnabled As Boolean
        Get
            Return (RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia", "iPhone Automatic Configuration Enabled", 0, "") = 1) AndAlso (ActiveSyncEnabled OrElse CalDAVEnabled)
        End Get
    End Property

    ''' <summary>
    ''' Read each time LoadConfiguration runs; when it is not 1, server settings are not detected
    ''' and only the loaded custom configuration is used.
    ''' </summary>
    Public Shared ReadOnly Property AutoDetectionEnabled As Boolean
        Get
            Return (RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia", "iPhone Automatic Configuration AutoDetection Enabled", 0, "") = 1)
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the ActiveSync option appears on the form, and feeds
    ''' iPhoneConfigurationEnabled.
    ''' </summary>
    Public Shared ReadOnly Property ActiveSyncEnabled As Boolean
        Get
            Return (RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia", "ActiveSync", 0, "") = 1)
        End Get
    End Property

    ''' <summary>
    ''' Read from a different key than the other flags. It decides whether the combined IMAP,
    ''' CardDAV and CalDAV option appears on the form.
    ''' </summary>
    Public Shared ReadOnly Property CalDAVEnabled As Boolean
        Get
            Return (RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\HTTPMAIL", "CalDAV Status", 0, "") = 1)
        End Get
    End Property

    ''' <summary>
    ''' Returns a complete HTML page as one string. IconDirectoryPath and MissingProtocols are
    ''' inserted without encoding, so callers must pass ready-made text; HandleWebFormPostBack
    ''' encodes each protocol name before building MissingProtocols. EmailAddress is
    ''' attribute-encoded and pre-fills the address box. A non-empty MissingProtocols marks the
    ''' second round of the flow.
    ''' </summary>
    Public Shared Function GetWebForm(IconDirectoryPath As String, Optional EmailAddress As String = "", Optional MissingProtocols As String = "") As String
        Dim strHTML As New System.Text.StringBuilder
        strHTML.AppendLine("<html>")
        strHTML.AppendLine("  <head>")
        strHTML.AppendLine("    <meta name=""viewport"" content=""width=device-width"">")
        strHTML.AppendLine("    <title>Automatic iPhone Configuration</title>")
        strHTML.AppendLine("    <style>")
        strHTML.AppendLine("      body          {background:#C5CCD4;margin:0;font-family:Arial,""sans-serif"";}")
        strHTML.AppendLine("      h1, h2, h3    {color:#475168;font-weight:bold;margin:0;padding:0;text-shadow:1px 1px 0px rgba(255,255,255,.5);-webkit-text-shadow:1px 1px 0px rgba(255,255,255,.5);-moz-text-shadow:1px 1px 0px rgba(255,255,255,.5);margin-bottom:7px;}")
        strHTML.AppendLine("      h1            {font-size:18px;}")
        strHTML.AppendLine("      h2            {font-size:15px;}")
        strHTML.AppendLine("      h3            {font-size:13px;}")
        strHTML.AppendLine("      input, select, textarea   {width:100%;font-size:12px;color:#555;background:#E2E5E8;margin:0;padding:0;box-sizing:border-box;-moz-box-sizing:border-box;-webkit-box-sizing:border-box;text-shadow:1px 1px 1px rgba(255,255,255,0.7);-webkit-text-shadow:1px 1px 1px rgba(255,255,255,0.7);-moz-text-shadow:1px 1px 1px rgba(255,255,255,0.7);box-shadow:0px 1px 1px rgba(255,255,255,0.7);-webkit-box-shadow:0 1px 1px rgba(255,255,255,0.7);-moz-box-shadow:0 1px 1px rgba(255,255,255,0.7);border-radius:5px;-webkit-border-radius:5px;-moz-border-radius:5px;border:1px solid #969696;padding:4px 7px 4px 7px;margin-bottom:15px;}")
        strHTML.AppendLine("      input, select             {height:30px;}")
        strHTML.AppendLine("      select                    {padding:4px 7px 4px 2px;}")
        strHTML.AppendLine("      input:disabled, textarea:disabled, select:disabled  {color:#A2A2A2;border-color:#ccc;background:#D3D8DE;}")
        strHTML.AppendLine("      input:focus, select:focus, textarea:focus {background:#fff;outline:0;border:1px solid #0193CF;box-shadow:none;}")
        strHTML.AppendLine("      input[type=""radio""]         {width:auto !important;height:auto !important;border:0;background:none;margin:0 5px 0 0;padding:2px 0 0 0;box-shadow:none;-webkit-box-shadow:none;-moz-box-shadow:none;}")
        strHTML.AppendLine("      input[type=""checkbox""]      {width:auto !important;height:auto !important;border:0;background:none;margin:0 5px 0 0;padding:2px 0 0 0;border-radius:0;-webkit-border-radius:0;-moz-border-radius:0;box-shadow:none;-webkit-box-shadow:none;-moz-box-shadow:none;}")
        strHTML.AppendLine("      input[type=""button""]        {width:auto !important;height:auto !important;border:0;padding:0;padding:6px !important;}")
        strHTML.AppendLine("      .button       {display:inline-block;width:100%;min-width:70px;height:27px;margin:0px 4px 10px 0px;padding-top:8px;text-decoration:none !important;color:#333 !important;font-size:14px;font-weight:bold;text-align:center;cursor:pointer;")
        strHTML.AppendLine("                     border-radius:4px;-webkit-border-radius:4px;-moz-border-radius:4px;")
        strHTML.AppendLine("                     border:1px solid #969696;")
        strHTML.AppendLine("                     background:none !important;")
        strHTML.AppendLine("                     background:linear-gradient(to bottom, #FFFFFF, #E3E3E3) !important; /* W3C */")
        strHTML.AppendLine("                     background:-moz-linear-gradient(top, #FFFFFF, #E3E3E3) !important; /* FF3.6+ */")
        strHTML.AppendLine("                     background:-webkit-linear-gradient(top, #FFFFFF, #E3E3E3) !important; /* Chrome10+,Safari5.1+ */")
        strHTML.AppendLine("                     background:-webkit-gradient(linear, 0% 0%, 0% 100%, from(#FFFFFF), to(#E3E3E3)) !important; /* Chrome,Safari4+ */")
        strHTML.AppendLine("                     background:-ms-linear-gradient(top, #FFFFFF, #E3E3E3) !important; /* IE10+ */")
        strHTML.AppendLine("                     background:-o-linear-gradient(top, #FFFFFF, #E3E3E3) !important; /* Opera 11.10+ */")
        strHTML.AppendLine("                     filter:progid:DXImageTransform.Microsoft.gradient(startColorstr='#FFFFFF', endColorstr='#E3E3E3', GradientType=0) !important; /* IE7-9 */")
        strHTML.AppendLine("                     _background:#E3E3E3 !important; /* IE 6 */")
        strHTML.AppendLine("}")
        strHTML.AppendLine("      .button.blue  {color:#fff !important;text-shadow:1px 1px 0px rgba(0,0,0,0.6);-webkit-text-shadow:1px 1px 0px rgba(0,0,0,0.6);-moz-text-shadow:1px 1px 0px rgba(0,0,0,0.6);")
        strHTML.AppendLine("                     border:1px solid #294E85 !important;")
        strHTML.AppendLine("                     background:linear-gradient(to bottom, #6BADF9, #306AD6) !important; /* W3C */")
        strHTML.AppendLine("                     background:-moz-linear-gradient(top, #6BADF9, #306AD6) !important; /* FF3.6+ */")
        strHTML.AppendLine("                     background:-webkit-linear-gradient(top, #6BADF9, #306AD6) !important; /* Chrome10+,Safari5.1+ */")
        strHTML.AppendLine("                     background:-webkit-gradient(linear, 0% 0%, 0% 100%, from(#6BADF9), to(#306AD6)) !important; /* Chrome,Safari4+ */")
        strHTML.AppendLine("                     background:-ms-linear-gradient(top, #6BADF9, #306AD6) !important; /* IE10+ */")
        strHTML.AppendLine("                     background:-o-linear-gradient(top, #6BADF9, #306AD6) !important; /* Opera 11.10+ */")
        strHTML.AppendLine("                     filter:progid:DXImageTransform.Microsoft.gradient(startColorstr='#6BADF9', endColorstr='#306AD6', GradientType=0) !important; /* IE7-9 */")
        strHTML.AppendLine("                     _background:#306AD6 !important; /* IE 6 */")
        strHTML.AppendLine("                     box-shadow:inset 0px 1px 0px rgba(255,255,255,0.3), 0px 1px 0px rgba(0,0,0,0.1);")
        strHTML.AppendLine("                     -webkit-box-shadow:inset 0px 1px 0px rgba(255,255,255,0.3), 0 1px 0px rgba(0,0,0,0.1);")
        strHTML.AppendLine("                     -moz-box-shadow:inset 0px 1px 0px rgba(255,255,255,0.3), 0 1px 0px rgba(0,0,0,0.1);")
        strHTML.AppendLine("}")
        strHTML.AppendLine("      .button:hover, .button:focus {text-decoration:none !important;color:#333 !important;border:1px solid #0193CF;cursor:pointer;")
        strHTML.AppendLine("                     background:linear-gradient(to bottom, #FFFFFF, #E3E3E3); /* W3C */")
        strHTML.AppendLine("                     background:-moz-linear-gradient(top, #FFFFFF, #E3E3E3); /* FF3.6+ */")
        strHTML.AppendLine("                     background:-webkit-linear-gradient(top, #FFFFFF, #E3E3E3); /* Chrome10+,Safari5.1+ */")
        strHTML.AppendLine("                     background:-webkit-gradient(linear, 0% 0%, 0% 100%, from(#FFFFFF), to(#E3E3E3)); /* Chrome,Safari4+ */")
        strHTML.AppendLine("                     background:-ms-linear-gradient(top, #FFFFFF, #E3E3E3); /* IE10+ */")
        strHTML.AppendLine("                     background:-o-linear-gradient(top, #FFFFFF, #E3E3E3); /* Opera 11.10+ */")
        strHTML.AppendLine("                     filter:progid:DXImageTransform.Microsoft.gradient(startColorstr='#FFFFFF', endColorstr='#E3E3E3', GradientType=0); /* IE7-9 */")
        strHTML.AppendLine("                     _background:#E3E3E3; /* IE 6 */")
        strHTML.AppendLine("}")
        strHTML.AppendLine("      .button.blue:hover, button.blue:focus {color:#fff !important;border:1px solid #294E85 !important;cursor:pointer;")
        strHTML.AppendLine("                     background:linear-gradient(to bottom, #87C8FF, #508BF6) !important; /* W3C */")
        strHTML.AppendLine("                     background:-moz-linear-gradient(top, #87C8FF, #508BF6) !important; /* FF3.6+ */")
        strHTML.AppendLine("                     background:-webkit-linear-gradient(top, #87C8FF, #508BF6) !important; /* Chrome10+,Safari5.1+ */")
        strHTML.AppendLine("                     background:-webkit-gradient(linear, 0% 0%, 0% 100%, from(#87C8FF), to(#508BF6)) !important; /* Chrome,Safari4+ */")
        strHTML.AppendLine("                     background:-ms-linear-gradient(top, #87C8FF, #508BF6) !important; /* IE10+ */")
        strHTML.AppendLine("                     background:-o-linear-gradient(top, #87C8FF, #508BF6) !important; /* Opera 11.10+ */")
        strHTML.AppendLine("                     filter:progid:DXImageTransform.Microsoft.gradient(startColorstr='#87C8FF', endColorstr='#508BF6', GradientType=0) !important; /* IE7-9 */")
        strHTML.AppendLine("                     _background:#508BF6 !important; /* IE 6 */")
        strHTML.AppendLine("}")
        strHTML.AppendLine("      .button:active {border:1px solid #828282;background:#E1E1E1;box-shadow:inset 0px 1px 1px rgba(0,0,0,0.2);-webkit-box-shadow:inset 0 1px 1px rgba(0,0,0,0.2);-moz-box-shadow:inset 0 1px 1px rgba(0,0,0,0.2);}")
        strHTML.AppendLine("      .button.blue:active {border:1px solid #294E85 !important;background:#4E8CE8 !important;box-shadow:inset 0px 1px 1px rgba(0,0,0,0.2);-webkit-box-shadow:inset 0 1px 1px rgba(0,0,0,0.2);-moz-box-shadow:inset 0 1px 1px rgba(0,0,0,0.2);}")
        strHTML.AppendLine("      .header       {width:100%;height:33px;padding-top:10px;border-bottom:1px solid #424E5E;")
        strHTML.AppendLine("                     background:linear-gradient(to bottom, #AFBBCC, #7088A7); /* W3C */")
        strHTML.AppendLine("                     background:-moz-linear-gradient(top, #AFBBCC, #7088A7); /* FF3.6+ */")
        strHTML.AppendLine("                     background:-webkit-linear-gradient(top, #AFBBCC, #7088A7); /* Chrome10+,Safari5.1+ */")
        strHTML.AppendLine("                     background:-webkit-gradient(linear, 0% 0%, 0% 100%, from(#AFBBCC), to(#7088A7)); /* Chrome,Safari4+ */")
        strHTML.AppendLine("                     background:-ms-linear-gradient(top, #AFBBCC, #7088A7); /* IE10+ */")
        strHTML.AppendLine("                     background:-o-linear-gradient(top, #AFBBCC, #7088A7); /* Opera 11.10+ */")
        strHTML.AppendLine("                     filter:progid:DXImageTransform.Microsoft.gradient(startColorstr='#AFBBCC', endColorstr='#7088A7', GradientType=0); /* IE7-9 */")
        strHTML.AppendLine("                     _background:#7088A7; /* IE6 */")
        strHTML.AppendLine("                     box-shadow:inset 0px 1px 0px rgba(255,255,255,0.4);")
        strHTML.AppendLine("                     -webkit-box-shadow:inset 0px 1px 0px rgba(255,255,255,0.4);")
        strHTML.AppendLine("                     -moz-box-shadow:inset 0px 1px 0px rgba(255,255,255,0.4);")
        strHTML.AppendLine("}")
        strHTML.AppendLine("      .header h1    {color:#fff;text-align:center;text-shadow:0px -1px 1px rgba(0,0,0,0.5);-webkit-text-shadow:0px -1px 1px rgba(0,0,0,0.5);-moz-text-shadow:0px -1px 1px rgba(0,0,0,0.5);margin:0;padding:0;}")
        strHTML.AppendLine("      .content      {padding:10px;}")
        strHTML.AppendLine("      .option       {background:#fff;border:1px solid #aaa;clear:both;padding:10px;margin-bottom:10px;box-sizing:border-box;-moz-box-sizing:border-box;-webkit-box-sizing:border-box;display:inline-block;width:100%;border-radius:8px;-webkit-border-radius:8px;-moz-border-radius:8px;box-shadow:0px 1px 1px rgba(255,255,255,0.7);-webkit-box-shadow:0 1px 1px rgba(255,255,255,0.7);-moz-box-shadow:0 1px 1px rgba(255,255,255,0.7);}")
        strHTML.AppendLine("      .option .icon {float:left;width:64px;height:64px;margin-right:12px;}")
        ' The icon folder path is joined straight into the CSS url(), so it must not contain
        ' characters that end the url or the rule.
        strHTML.AppendLine("      .option .icon.settings        {background:url(" & IconDirectoryPath & "/icon_settings.png) no-repeat 0 -2px;}")
        strHTML.AppendLine("      .option .title                {font-size:16px;font-weight:bold;color:#333;margin:0;padding:0;}")
        strHTML.AppendLine("      .option .details              {font-size:13px;color:#999;padding-top:5px;}")
        strHTML.AppendLine("      .foot_bttns   {width:100%;margin-top:30px;}")
        strHTML.AppendLine("    </style>")
        strHTML.AppendLine("  </head>")
        strHTML.AppendLine("  <body>")
        strHTML.AppendLine("    <div class=""header"">")
        strHTML.AppendLine("      <h1>Automatic Configuration</h1>")
        strHTML.AppendLine("    </div>")
        strHTML.AppendLine("    <div class=""content"">")

        ' On the second round the form posts to ?force=true. HandleWebFormPostBack then sends the
        ' payload even though some of the chosen protocols are still unavailable.
        If Not String.IsNullOrEmpty(MissingProtocols) Then
            strHTML.AppendLine("      <form id=""configForm"" method=""post"" action=""?force=true"">")
        Else
            strHTML.AppendLine("      <form id=""configForm"" method=""post"">")
        End If

        strHTML.AppendLine("        <h2>Enter your email address:</h2>")
        ' Attribute encoding stops a quote in the address from ending the value attribute early.
        strHTML.AppendLine("        <input type=""text"" name=""email"" value=""" & System.Web.HttpUtility.HtmlAttributeEncode(EmailAddress) & """ /><br />")
        strHTML.AppendLine("        <h2>Enter your password:</h2>")
        ' The password is never echoed back, so after the missing-protocols page the user must
        ' type it again before resubmitting.
        strHTML.AppendLine("        <input type=""password"" name=""password"" value="""" /><br /><br />")
        strHTML.AppendLine("        <h2>Select the services you wish to configure:</h2>")
        ' Uses the same template paths as LoadConfiguration. An option is offered only when its
        ' template file exists, because LoadConfiguration skips a protocol whose template is
        ' absent.
        Dim name As New DirectoryInfo(String.Format("{0}\iPhoneConfig\Templates", modConfig.GetMailConfigDirectory("")))
        Dim asTemplateFile As New FileInfo(String.Format("{0}\Mail\activesync\template.txt", name.FullName))
        Dim imapTemplateFile As New FileInfo(String.Format("{0}\Mail\imap-dav\template.txt", name.FullName))

        ' The checkbox name "ActiveSync" becomes the dictionary key in HandleWebFormPostBack. It
        ' must match the protocol attribute value used in the ActiveSync template.
        If ActiveSyncEnabled AndAlso asTemplateFile.Exists Then
            strHTML.AppendLine("        <label>")
            strHTML.AppendLine("          <div class=""option"">")
            strHTML.AppendLine("            <div class=""icon settings""></div>")
            strHTML.AppendLine("            <input type=""checkbox"" name=""ActiveSync"" checked=""checked"" /><span class=""title"">Exchange ActiveSync</span><br />")
            strHTML.AppendLine("            <div class=""details"">Configure your device to access your mail, contacts and appointments through ActiveSync.</div>")
            strHTML.AppendLine("          </div>")
            strHTML.AppendLine("        </label>")
        End If

        If CalDAVEnabled AndAlso imapTemplateFile.Exists Then
            strHTML.AppendLine("        <label>")
            strHTML.AppendLine("          <div class=""option"">")
            strHTML.AppendLine("            <div class=""icon settings""></div>")
            ' The comma-joined name is split by HandleWebFormPostBack into the three keys IMAP,
            ' CalDAV and CardDAV. Each key must match a protocol attribute value in the templates.
            strHTML.AppendLine("            <input type=""checkbox"" name=""IMAP,CalDAV,CardDAV"" checked=""checked"" /><span class=""title"">IMAP, CardDAV & CalDAV</span><br />")
            strHTML.AppendLine("            <div class=""details"">Configure your device to access your mail, contacts and appointments through IMAP, CardDAV & CalDAV.</div>")
            strHTML.AppendLine("          </div>")
            strHTML.AppendLine("        </label>")
        End If

        ' MissingProtocols is expected to hold li items, which this list wraps.
        If Not String.IsNullOrEmpty(MissingProtocols) Then
            strHTML.AppendLine("Automatic configuration is not available for the following services on your domain:<br />")
            strHTML.AppendLine("<ul>")
            strHTML.AppendLine(MissingProtocols)
            strHTML.AppendLine("</ul>")
            strHTML.AppendLine("Click the Configure button again to configure the other services you selected which are available.<br />")
        End If

        strHTML.AppendLine("        <div class=""foot_bttns"">")
        ' There is no submit button, so this link submits the form from script; Cancel steps back
        ' one page in the browser history.
        strHTML.AppendLine("            <a class=""button blue"" onclick=""document.getElementById('configForm').submit();"">Configure</a>")
        strHTML.AppendLine("            <a class=""button"" onclick=""history.go(-1);return false;"">Cancel</a>")
        strHTML.AppendLine("        </div>")
        strHTML.AppendLine("      </form>")
        strHTML.AppendLine("    </div>")
        strHTML.AppendLine("  </body>")
        strHTML.AppendLine("</html>")
        Return strHTML.ToString
    End Function

    ''' <summary>
    ''' Acts only when an address was posted and at least one checkbox was ticked; otherwise it
    ''' writes nothing and returns to its caller. Each branch that writes output calls Response.End,
    ''' so nothing after it in the request pipeline adds to the page.
    ''' </summary>
    Public Shared Sub HandleWebFormPostBack(IconDirectoryPath As String, Request As System.Web.HttpRequest, Response As System.Web.HttpResponse)
        Dim email As String = Request("email")
        Dim password As String = Request("password")
        Dim lsProtocols As New Dictionary(Of String, Boolean)

        ' A ticked checkbox without a value attribute posts "on", and an unticked one is not
        ' posted at all. So every form field whose value is "on" counts as a protocol choice. Each
        ' name is split on commas, and every protocol starts as False until GetConfiguration finds
        ' a matching template section.
        For Each key As String In Request.Form
            If Request.Form(key) = "on" Then
                For Each protocol As String In key.Split(",")
                    ' Dictionary.Add throws ArgumentException if two ticked fields yield the same
                    ' protocol name. The form's own two fields give four distinct names.
                    lsProtocols.Add(protocol, False)
                Next
            End If
        Next

        If Not String.IsNullOrEmpty(email) AndAlso lsProtocols.Count > 0 Then
            Dim strErrorMessage As String = String.Empty
            ' strErrorMessage starts as String.Empty rather than Nothing, because
            ' LoadConfiguration writes its disabled-detection message only when the passed value
            ' is not Nothing. GetConfiguration also sets entries in lsProtocols to True as a side
            ' effect.
            Dim strConfig As String = GetConfiguration(email, password, lsProtocols, Request.Url.Host, Request.Url.Port, Request.IsSecureConnection, strErrorMessage)

            ' A non-empty payload means at least one chosen protocol matched a template section.
            If Not String.IsNullOrEmpty(strConfig) Then
                Dim strMissingProtocols As String = String.Empty

                ' Entries still False are choices no template section offered. For example, if the
                ' user ticks both boxes but only ActiveSync is available, IMAP, CalDAV and CardDAV
                ' stay False and become three list items.
                For Each protocol As String In lsProtocols.Keys
                    If Not lsProtocols(protocol) Then
                        strMissingProtocols &= ("<li>" & System.Web.HttpUtility.HtmlEncode(protocol) & "</li>")
                    End If
                Next

                ' The payload is sent when nothing is missing, or when the user has already seen
                ' the missing list and resubmitted through the ?force=true action. Otherwise the
                ' form is shown again with that list.
                If Request("force") = "true" OrElse String.IsNullOrEmpty(strMissingProtocols) Then
                    'We've got the configuration payload so we'll pass it back to the client and let it do the rest
                    Response.ContentType = "text/xml"
                    ' The attachment header with a .mobileconfig file name makes the browser hand
                    ' the XML to the device as a profile rather than showing it.
                    Response.AddHeader("Content-Disposition", "attachment; filename=""payload.mobileconfig""")
                    Response.Write(strConfig)
                    Response.End()
                Else
                    ' The form is shown again with the address filled in; its action now carries
                    ' force=true, so the next post sends whatever is available.
                    Response.Write(GetWebForm(IconDirectoryPath, email, strMissingProtocols))
                    Response.End()
                End If
            Else
                'We were unable to generate the configuration payload so we'll output the error and go back
                Response.Write("<p>Unable to automatically detect configuration settings for user: " & System.Web.HttpUtility.HtmlEncode(email) & "<p>")

                ' Details appear only when LoadConfiguration or DetectSettings recorded messages.
                If Not String.IsNullOrEmpty(strErrorMessage) Then
                    Response.Write("<p>The following events occured when trying to automatically detect settings for the domain:<p>")
                    Response.Write("<pre>" & System.Web.HttpUtility.HtmlEncode(strErrorMessage) & "</pre>")
                End If

                ' The back link returns to the form, which keeps the address the browser had
                ' filled in but not the password.
                Response.Write("<a href=""#"" onclick=""history.go(-1);return false;"">Back</a>")
                Response.End()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached XML that LoadConfiguration writes for a domain. It returns an empty
    ''' string when the file does not exist or cannot be read, because read errors are swallowed.
    ''' </summary>
    Public Shared Function LoadFromFile(DomainName As String) As String
        Dim strXML As String = String.Empty
        Dim name As FileInfo = CacheFileName(DomainName)

        If name.Exists Then
            Try
                strXML = File.ReadAllText(name.FullName)
            Catch
            End Try
        End If

        Return strXML
    End Function

    ''' <summary>
    ''' Returns the finished payload, or an empty string when the address is not exactly one local
    ''' part and one domain, the domain yields no template, or no chosen protocol matches. The
    ''' Protocols values are changed in place: a key becomes True when a template section for it is
    ''' kept. For example, "a@b@c" splits into three parts, so mailbox and domain stay empty and the
    ''' result is an empty string.
    ''' </summary>
    Public Shared Function GetConfiguration(EmailAddress As String, Password As String, Protocols As Dictionary(Of String, Boolean), WebHostAddress As String, WebHostPort As Long, WebHostUsesSSL As Boolean, Optional ByRef ErrorMessage As String = Nothing) As String
        Dim strPayload As String = String.Empty
        Dim strEmailAddressParts() As String = EmailAddress.Split("@")
        Dim strMailbox As String = String.Empty
        Dim strDomain As String = String.Empty

        If strEmailAddressParts.Length = 2 Then
            strMailbox = strEmailAddressParts(0)
            strDomain = strEmailAddressParts(1)
        End If

        'Check for postmaster mapping
        Dim strPostOffice As String = String.Empty

        ' Looks up an address mapping for the SMTP address. The search fields are blanked and
        ' Status is set to -1 before GetAddressMap fills them. A return of 1 means a mapping was
        ' found.
        Using address As New AddressMap
            address.SourceAddress = "[SMTP:" & EmailAddress & "]"
            address.Account = ""
            address.DestinationAddress = ""
            address.Scope = ""
            address.Status = -1

            Dim retVal As Long = address.GetAddressMap

            If (retVal = 1) Then
                strPostOffice = address.Account
                Dim m As String = address.Mailbox

                If (m.Length > 0) Then
                    strMailbox = m
                Else
                    'There's no mailbox set in the address map (postmaster to postoffice type)
                    'So we'll just use the address local part
                End If
            Else
                'No address mapping detected so use the domain as the postoffice
                strPostOffice = strDomain
            End If
        End Using

        ' Both parts are needed because the domain selects the templates and the mailbox fills the
        ' {Mailbox} and {DisplayName} placeholders.
        If Not String.IsNullOrEmpty(strMailbox) AndAlso Not String.IsNullOrEmpty(strDomain) Then
            ' StartCacheThread is True here, so every successful load also rewrites the domain's
            ' cache file.
            Dim xmlTemplate As String = LoadConfiguration(strDomain, WebHostAddress, WebHostPort, WebHostUsesSSL, ErrorMessage, True)
            Dim blnValidProtocolsFound As Boolean = False
            Dim xml As New XmlDocument

            If Not String.IsNullOrEmpty(xmlTemplate) Then
                ' With no resolver, LoadXml does not fetch the DTD that the plist doctype refers
                ' to.
                xml.XmlResolver = Nothing

                xml.LoadXml(xmlTemplate)

                'Only return protocols which are both available to iPhoneConfig and selected by the user
                'The matches are listed first: removing a node while the XPath result is walked ends the walk early
                For Each element As XmlElement In xml.SelectNodes("//*[@protocol]").Cast(Of XmlElement).ToList()
                    ' Keys are compared with the dictionary's default case-sensitive comparer, so
                    ' a template value "imap" would not match the form's "IMAP". A kept element
                    ' loses its protocol attribute so that the attribute is not in the payload; a
                    ' rejected element is removed together with everything inside it.
                    Dim strProtocol As String = element.Attributes("protocol").Value

                    If Protocols.ContainsKey(strProtocol) Then
                        element.Attributes.RemoveNamedItem("protocol")
                        blnValidProtocolsFound = True
                        Protocols(strProtocol) = True
                    Else
                        element.ParentNode.RemoveChild(element)
                    End If
                Next
            End If

            ' Even when a template loaded, no matching section means an empty payload, which
            ' HandleWebFormPostBack reports as a failure.
            If blnValidProtocolsFound Then
                ' Placeholders are replaced in the serialized text rather than in the DOM.
                ' SecurityElement.Escape turns &, <, >, quotes and apostrophes into entities so
                ' user values cannot break the XML. The display name is the same as the mailbox,
                ' and the password is written into the payload as escaped text.
                strPayload = xml.OuterXml _
                            .Replace("{EmailAddress}", System.Security.SecurityElement.Escape(EmailAddress)) _
                            .Replace("{Mailbox}", System.Security.SecurityElement.Escape(strMailbox)) _
                            .Replace("{DisplayName}", System.Security.SecurityElement.Escape(strMailbox)) _
                            .Replace("{Password}", System.Security.SecurityElement.Escape(Password))

                'Fix issue where XmlDocument is writing values and attributes into DTD which weren't already in DTD
                strPayload = strPayload.Replace(".dtd""[]><plist version=""1.0"">", ".dtd""><plist version=""1.0"">")
            End If
        End If

        ' Empty unless the address split cleanly and at least one chosen protocol matched a
        ' template section.
        Return strPayload
    End Function

    ''' <summary>
    ''' Builds the template text for a domain. It looks up the post office, loads the custom
    ''' autodiscover settings, optionally detects them, and joins doc.txt with the template for each
    ''' protocol set that is fully present. It then replaces the host, port and SSL placeholders. It
    ''' returns an empty string when the domain is not hosted here, no services are found, or no
    ''' template applies, and it adds a line to ErrorMessage in the first two cases.
    ''' </summary>
    Private Shared Function LoadConfiguration(DomainName As String, ByVal WebHostAddress As String, ByVal WebHostPort As Long, ByVal WebHostUsesSSL As Boolean, Optional ByRef ErrorMessage As String = Nothing, Optional ByVal StartCacheThread As Boolean = False) As String
        Dim strPostOffice As String = String.Empty

        ' Search fields are blanked and status values set to -1 before GetDomain fills them. Only
        ' a return of 1 supplies the post office; anything else leads to the "not serviced"
        ' message below.
        Using domainInfo As New Domain
            domainInfo.DomainName = DomainName
            domainInfo.Status = -1
            domainInfo.AccountName = ""
            domainInfo.DomainRedirectionStatus = -1

            Dim retVal As Long = domainInfo.GetDomain

            If (retVal = 1) Then
                strPostOffice = domainInfo.AccountName
            End If
        End Using

        Dim strIniPlist As String = String.Empty

        If Not String.IsNullOrEmpty(strPostOffice) Then
            'This domain is hosted here...
            Dim autoDiscoveryConfig As New AutodiscoverCustomConfiguration(DomainName, strPostOffice, True)

            autoDiscoveryConfig.Load()

            ' When detection is off, the message replaces any earlier text rather than being
            ' appended. It is written only when the caller passed a value that is not Nothing.
            If AutoDetectionEnabled Then
                autoDiscoveryConfig.DetectSettings(ErrorMessage, False)
            ElseIf Not (ErrorMessage Is Nothing) Then
                ErrorMessage = "AutoDetection has been disabled by the system administrator."
            End If

            If autoDiscoveryConfig.Protocols.Count > 0 Then
                Dim name As New DirectoryInfo(String.Format("{0}\iPhoneConfig\Templates", modConfig.GetMailConfigDirectory("")))
                Dim docTemplateFile As New FileInfo(String.Format("{0}\doc.txt", name.FullName))
                Dim asTemplateFile As New FileInfo(String.Format("{0}\Mail\activesync\template.txt", name.FullName))
                Dim imapTemplateFile As New FileInfo(String.Format("{0}\Mail\imap-dav\template.txt", name.FullName))
                Dim oExchange, oIMAP, oSMTP, oCardDAV, oCalDAV As Protocol

                oExchange = Nothing
                oIMAP = Nothing
                oSMTP = Nothing
                oCardDAV = Nothing
                oCalDAV = Nothing

                ' TryGetValue leaves a variable Nothing when its protocol was not found, and the
                ' checks below rely on that.
                autoDiscoveryConfig.Protocols.TryGetValue("ActiveSync", oExchange)
                autoDiscoveryConfig.Protocols.TryGetValue("IMAP", oIMAP)
                autoDiscoveryConfig.Protocols.TryGetValue("SMTP", oSMTP)
                autoDiscoveryConfig.Protocols.TryGetValue("CardDAV", oCardDAV)
                autoDiscoveryConfig.Protocols.TryGetValue("CalDAV", oCalDAV)

                Dim strSupportedProtocols As String = String.Empty

                ' The ActiveSync section is included when that protocol was found and its template
                ' file exists.
                If Not oExchange Is Nothing AndAlso asTemplateFile.Exists Then strSupportedProtocols &= File.ReadAllText(asTemplateFile.FullName)

                ' The IMAP and DAV section needs all four of IMAP, SMTP, CardDAV and CalDAV. For
                ' example, a domain with IMAP, SMTP and CalDAV but no CardDAV gets no IMAP section
                ' at all.
                If Not oIMAP Is Nothing AndAlso Not oSMTP Is Nothing AndAlso Not oCardDAV Is Nothing AndAlso Not oCalDAV Is Nothing AndAlso imapTemplateFile.Exists Then
                    strSupportedProtocols &= File.ReadAllText(imapTemplateFile.FullName)
                End If

                ' doc.txt is read without an existence check, so if it is missing File.ReadAllText
                ' throws FileNotFoundException to the caller.
                If Not (String.IsNullOrEmpty(strSupportedProtocols)) Then
                    strIniPlist = File.ReadAllText(docTemplateFile.FullName)

                    ' The protocol sections are spliced in first, so the host, port and SSL
                    ' placeholders inside them are filled by the replacements that follow.
                    strIniPlist = strIniPlist.Replace("{Protocols}", strSupportedProtocols)

                    ' UseSSL is written as lower-case text, so a Boolean True becomes true.
                    ' Placeholders for a protocol that was not found are left as they are.
                    If Not oExchange Is Nothing Then
                        strIniPlist = strIniPlist.Replace("{ActiveSyncHost}", oExchange.Host) _
                                                 .Replace("{ActiveSyncPort}", oExchange.Port) _
                                                 .Replace("{ActiveSyncUseSSL}", oExchange.UseSSL.ToString.ToLower())
                    End If

                    If Not oIMAP Is Nothing Then
                        strIniPlist = strIniPlist.Replace("{IMAPHost}", oIMAP.Host) _
                                                 .Replace("{IMAPPort}", oIMAP.Port) _
                                                 .Replace("{IMAPUseSSL}", oIMAP.UseSSL.ToString.ToLower())
                    End If

                    If Not oSMTP Is Nothing Then
                        strIniPlist = strIniPlist.Replace("{SMTPHost}", oSMTP.Host) _
                                                 .Replace("{SMTPPort}", oSMTP.Port) _
                                                 .Replace("{SMTPUseSSL}", oSMTP.UseSSL.ToString.ToLower())
                    End If

                    If Not oCardDAV Is Nothing Then
                        strIniPlist = strIniPlist.Replace("{CardDAVHost}", oCardDAV.Host) _
                                                 .Replace("{CardDAVPort}", oCardDAV.Port) _
                                                 .Replace("{CardDAVUseSSL}", oCardDAV.UseSSL.ToString.ToLower())
                    End If

                    If Not oCalDAV Is Nothing Then
                        strIniPlist = strIniPlist.Replace("{CalDAVHost}", oCalDAV.Host) _
                                                 .Replace("{CalDAVPort}", oCalDAV.Port) _
                                                 .Replace("{CalDAVUseSSL}", oCalDAV.UseSSL.ToString.ToLower())
                    End If

                    ' The post office comes from the domain lookup above, not from the address
                    ' mapping done in GetConfiguration.
                    strIniPlist = strIniPlist.Replace("{Postoffice}", strPostOffice)

                    ' The cache file is written in this same call, replacing any earlier copy. A
                    ' write failure throws to the caller, which then gets no payload.
                    If StartCacheThread Then
                        Dim cacheFile As FileInfo = CacheFileName(DomainName)

                        File.WriteAllText(cacheFile.FullName, strIniPlist)
                    End If
                End If
            Else
                ' These lines reach the user through the ByRef ErrorMessage, which
                ' HandleWebFormPostBack shows on the error page.
                AutodiscoverCustomConfiguration.AppendLineToString(ErrorMessage, "No configurable services detected for this domain.")
            End If
        Else
            ' Reached when the domain lookup did not return 1, so no custom configuration is
            ' loaded.
            AutodiscoverCustomConfiguration.AppendLineToString(ErrorMessage, "This domain is not serviced by this host.")
        End If

        Return strIniPlist
    End Function

    ''' <summary>
    ''' The domain name goes into the path as given. For example, example.com maps to the
    ''' iPhoneConfig folder file example.com.xml under the mail configuration directory.
    ''' </summary>
    Private Shared Function CacheFileName(DomainName As String) As FileInfo
        Return New FileInfo(String.Format("{0}\iPhoneConfig\{1}.xml", modConfig.GetMailConfigDirectory(""), DomainName))
    End Function
End Class
