' Stand-in for the mail server's .NET API, written from the callers in src/: time helpers,
' time zones, the appointment index of a mailbox and the items it points at.
Namespace CylaTia.Administration

    Public Module modTime
        ' Adds lMinutes to the date; the offset text is not used by the callers here.
        Public Function ApplyTimeZoneOffsetToDate(ByVal FixedDate As Date, ByVal TimeOffset As String, ByVal lMinutes As Integer) As Date
            Return FixedDate.AddMinutes(lMinutes)
        End Function

        Public Function LocalToUTC(ByVal dLocal As Date) As Date
            Return DateTime.SpecifyKind(dLocal, DateTimeKind.Local).ToUniversalTime()
        End Function

        Public Function UTCToLocal(ByVal dUTC As Date) As Date
            Return DateTime.SpecifyKind(dUTC, DateTimeKind.Utc).ToLocalTime()
        End Function

        Public Sub MakeFolderDirty(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sHost As String, ByVal sFolder As String)
            Throw New NotImplementedException()
        End Sub

        ' The 1-based item of a delimited string, "" past the last.
        Public Function GetListItem(ByVal sList As String, ByVal sDelimiter As String, ByVal nItem As Integer) As String
            Dim sItems As String() = Split(sList, sDelimiter)
            If nItem < 1 OrElse nItem > sItems.Length Then Return ""
            Return sItems(nItem - 1)
        End Function

        Public Function FileExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        Public Function FileOrDirectoryExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath) OrElse Directory.Exists(sPath)
        End Function

        Public Function getGUID() As String
            Return StoreLibrary.getGUID()
        End Function
    End Module

    Public Class StoreLibrary
        Public Shared Function getGUID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function
    End Class

    ' A time zone of System.TimeZoneInfo.
    Public Class InteropTimeZoneInfo
        Public ReadOnly Info As TimeZoneInfo

        Public Sub New(ByVal oInfo As TimeZoneInfo)
            Info = oInfo
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Info.DisplayName
            End Get
        End Property

        ' The zone's offset from UTC at a date given in UTC or in the zone's own time.
        Public Function GetUtcOffset(ByVal dDate As Date, ByVal Kind As DateTimeKind) As TimeSpan
            If Kind = DateTimeKind.Utc Then Return Info.GetUtcOffset(DateTime.SpecifyKind(dDate, DateTimeKind.Utc))
            Return Info.GetUtcOffset(DateTime.SpecifyKind(dDate, DateTimeKind.Unspecified))
        End Function
    End Class

    Public Module modTimeZone
        ' Nothing for an empty or unknown zone id.
        Public Function GetTimeZonebyID(ByVal sID As String) As InteropTimeZoneInfo
            If String.IsNullOrEmpty(sID) Then Return Nothing
            Try
                Return New InteropTimeZoneInfo(TimeZoneInfo.FindSystemTimeZoneById(sID))
            Catch ex As TimeZoneNotFoundException
                Return Nothing
            Catch ex As InvalidTimeZoneException
                Return Nothing
            End Try
        End Function

        Public Function GenerateVTimeZone(ByVal sID As String, ByVal oInfo As InteropTimeZoneInfo, ByVal nYear As Integer) As String
            Throw New NotImplementedException()
        End Function
    End Module

    ' The appointment index of a mailbox.
    Public Class AppointmentItems
        Public Host As String = ""
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public Period As String = ""
        Public StartTime As Long
        Public FinishTime As Long
        Public MessageID As String = ""

        Public Sub SetHost()
        End Sub

        Public Function AddAppointment() As Long
            Throw New NotImplementedException()
        End Function

        Public Function RemoveAppointment() As Long
            Throw New NotImplementedException()
        End Function

        Public Function FindFirstAppointment() As Long
            Throw New NotImplementedException()
        End Function

        Public Function FindNextAppointment() As Long
            Throw New NotImplementedException()
        End Function

        Public Function EditAppointment(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sMessageID As String, ByVal lStart As Long, ByVal lFinish As Long, ByVal sPeriod As String) As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function AdjustDOWMask(ByVal nMask As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function AdjustRecurrenceDayOfMonth(ByVal nDay As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function AdjustRecurrenceMonthOfYear(ByVal nMonth As Long, ByVal nDay As Long, ByVal dDate As Date, ByVal nMinutes As Long) As Long
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

Namespace CylaTia.Appointments
    ' An appointment item's text, kept as a file named by MessageID in the mailbox's Calendar folder.
    Public Class AppointmentItem
        Public Host As String = ""
        Public Postoffice As String = ""
        Public Mailbox As String = ""
        Public MessageID As String = ""
        Public ItemData As String = ""

        Public Sub SetHost()
        End Sub

        Public Function AppointmentItemWriteFirstChunk() As Long
            Throw New NotImplementedException()
        End Function

        Public Function AppointmentItemGetFirstChunk() As Long
            Throw New NotImplementedException()
        End Function

        Public Function AppointmentItemGetNextChunk() As Long
            Throw New NotImplementedException()
        End Function

        Public Function AppointmentItemDelete() As Long
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReplaceVCALPropertyValue(ByVal sVCal As String, ByVal sProperty As String, ByVal sValue As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal sTZID As String) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReplaceVCALTimezoneValue(ByVal sVCal As String, ByVal sVTimeZone As String) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace CylaTia.Connections
    ' No client connects here: what would be sent is recorded in Sent.
    Public Class Notify
        Public Shared ReadOnly Sent As New List(Of String)

        Public Function BuildGenericResponseHeader(ByVal sAction As String, ByVal sType As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal sExtra As String, ByVal sList As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function FormatDelimitedMessageList(ByVal sIDs As String, ByVal sDelimiter As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function SendToAllClients(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolder As String, ByVal sApplication As String, ByVal sResponse As String, ByVal nLength As Long) As Long
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
