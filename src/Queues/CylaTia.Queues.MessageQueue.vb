Imports System.Runtime.InteropServices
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
    ''' may not reach the library intact. Pointers to plain strings, as Mono marshals no Ansi BSTR.
    ''' </summary>
    Private Declare Ansi Function GenerateQueueFile Lib "MEAIQUE.dll" (<MarshalAs(UnmanagedType.LPStr)> ByRef MessageFilename As String, <MarshalAs(UnmanagedType.LPStr)> ByRef Sender As String, <MarshalAs(UnmanagedType.LPStr)> ByRef RecipientList As String, <MarshalAs(UnmanagedType.LPStr)> ByRef MessageID As String) As Integer

    Public Function CreateMessageFromTemplate(TemplateFile As String, OutputFile As String, ParamListAsXML As String) As Long
        Return GenerateMessageFromTemplate(TemplateFile, OutputFile, ParamListAsXML)
    End Function
    Private Declare Ansi Function GenerateMessageFromTemplate Lib "MEAIQUE.dll" (<MarshalAs(UnmanagedType.LPStr)> ByRef TemplateFile As String, <MarshalAs(UnmanagedType.LPStr)> ByRef OutputFile As String, <MarshalAs(UnmanagedType.LPStr)> ByRef ParamListAsXML As String) As Integer

End Class
End Namespace
