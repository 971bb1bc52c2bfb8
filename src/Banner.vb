' Returns the banner campaign XML for a postoffice and mailbox. The campaign name comes from the
' "BannerCampaign" option and falls back to "_default". The file is read from the Campaigns folder
' under the configuration directory held in the registry. The result is the whole file text, or an
' empty BANNERS element when the file is absent.
Imports System.IO
Imports Newtonsoft.Json
Imports CylaTia.Administration


Public Class Banner
    Public Postoffice As String
    Public Mailbox As String

    Public Function FetchDefaultCampaignAsXMLString() As String
        Dim Buffer As String
        Dim Filename As String

        Dim CampaignName As String = Administration.Options.GetStringOptionValue("BannerCampaign", Me.Postoffice, Me.Mailbox, "WebMail")

        If CampaignName = "" Then
            CampaignName = "_default"
        End If

        Dim ConfigPath As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
        Filename = ConfigPath & "\Campaigns\" & CampaignName & ".xml"

        If File.Exists(Filename) Then
            Dim t As StreamReader = New StreamReader(Filename)
            Buffer = t.ReadToEnd()
            t.Close()
        Else
            Return "<BANNERS></BANNERS>"
        End If

        Return Buffer
    End Function
End Class
