Namespace Queues
Public Class MessageQueue

    ''' <summary>
    ''' Returns the native result widened to Long; what the value means is set by MEAIQUE.dll.
    ''' </summary>
    Public Function CreateQueueFile(MessageFilename As String, Sender As String, RecipientList As String, MessageID As String) As Long
        Return GenerateQueueFile(MessageFilename, Sender, RecipientList, MessageID)
    End Function
    ''' <summary>
    ''' Declared Ansi, so strings are marshalled in the system code page, and characters outside it
    ''' may not reach the library intact.
    ''' </summary>
    Private Declare Ansi Function GenerateQueueFile Lib "MEAIQUE.dll" (ByRef MessageFilename As String, ByRef Sender As String, ByRef RecipientList As String, ByRef MessageID As String) As Integer

    Public Function CreateMessageFromTemplate(TemplateFile As String, OutputFile As String, ParamListAsXML As String) As Long
        Return GenerateMessageFromTemplate(TemplateFile, OutputFile, ParamListAsXML)
    End Function
    Private Declare Ansi Function GenerateMessageFromTemplate Lib "MEAIQUE.dll" (ByRef TemplateFile As String, ByRef OutputFile As String, ByRef ParamListAsXML As String) As Integer

End Class
End Namespace
