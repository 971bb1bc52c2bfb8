' Saves an uploaded file's bytes to a server folder and can wrap a saved file as a one-part base64
' MIME message in a .MAI file. Path, FileName and InternalFileName must be set first, since
' ResolveFileName combines the folder and internal name that Save and FileSave write to. Setting
' FileName fills InternalFileName only when none is set yet, so setting InternalFileName first
' keeps it. WrapFileInRFC822 then reads the saved file, writes the message and deletes the saved
' copy.
Option Compare Text
Option Explicit On
Imports System.Web.UI
Imports CylaTia.Messages.Message
Imports System.IO
Public Class FileUpload

    Private poFormDetails As UploadFormDetails
    Private psServerPath As String
    Private psServerFilename As String = ""
    Private psFileName As String = ""
    Private pbytArrContents() As Byte
    Private psError As String

    Public Property Path() As String
        Set(ByVal Value As String)
            ' The trailing backslash is an invariant because WrapFileInRFC822 joins folder and
            ' file names by plain concatenation.
            If Value.EndsWith("\") Then
                psServerPath = Value
            Else
                psServerPath = Value & "\"
            End If
        End Set
        Get

            Return psServerPath
        End Get
    End Property

    Public Property FileName() As String
        Set(ByVal Value As String)
            ' we can't accept the posteed path here since it is user input, and
            '   can not be trusted

            Dim sTemp As String

            sTemp = Value.Replace(vbCr, "")
            sTemp = sTemp.Replace(vbLf, "")
            sTemp = sTemp.Replace("/", "\")

            ' Only the last path segment is kept: "C:\docs\a.txt" and "docs/a.txt" both give
            ' "a.txt", and a name ending in a separator gives "".
            If InStr(sTemp, "\", CompareMethod.Text) > 0 Then
                psFileName = GetFileNameFromPath(sTemp)
            Else
                psFileName = TrimSpaces(sTemp)
            End If

            ' The display name becomes the server name only when no internal name exists yet and
            ' it contains no invalid file-name characters.
            If psServerFilename.Length = 0 AndAlso psFileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) = -1 Then
                Me.psServerFilename = psFileName
            End If
        End Set

        Get
            Dim sRet As String
            ' With no display name, the internal name is returned and also cached as the display
            ' name.
            If psFileName.Length = 0 Then
                If psServerFilename.Length > 0 Then
                    sRet = psServerFilename
                    psFileName = psServerFilename
                Else
                    sRet = ""
                End If
            Else
                sRet = psFileName
            End If

            Return sRet
        End Get
    End Property
    Public Property InternalFileName() As String
        Set(ByVal Value As String)
            ' A name with invalid characters clears the internal name rather than keeping an
            ' earlier one.
            If Value.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) <> -1 Then
                psServerFilename = ""
            Else
                psServerFilename = Value
            End If

        End Set
        Get
            Return psServerFilename
        End Get
    End Property


    Public Property bytArrContents() As Byte()
        Set(ByVal Value As Byte())
            Me.pbytArrContents = Value
        End Set

        Get
            Return pbytArrContents
        End Get
    End Property

    ReadOnly Property UploadError() As String
        Get
            Return psError
        End Get
    End Property

    ReadOnly Property FormDetails() As UploadFormDetails
        Get
            ' Created on first read, so later reads return the same instance.
            If poFormDetails Is Nothing Then
                poFormDetails = New UploadFormDetails
            End If
            Return poFormDetails
        End Get

    End Property

    ' Create default path - app's current directory
    Private Function GetDefaultPath() As String
        Dim sAppPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        If Right(sAppPath, 1) <> "\" Then
            sAppPath = sAppPath & "\"
        End If

        Return sAppPath
    End Function


    Public Function ResolveFileName(ByRef FullPath As String) As Boolean
        ' check that the path is a valid path
        If System.IO.Directory.Exists(psServerPath) Then
            ' With no internal name set, FullPath is just the folder itself.
            FullPath = System.IO.Path.Combine(psServerPath, psServerFilename)
            Return True
        Else
            psError = psServerPath & " is an invalid path"
            FullPath = ""
            Return False
        End If
    End Function


    Private Function GetFileNameFromPath(ByRef sPath As String) As String
        Dim sFileName As String
        Dim arr() As String
        Dim iCount As Short

        If Len(sPath) = 0 Then
            Return ""
        End If


        arr = Split(sPath, "\")
        iCount = UBound(arr)
        ' Callers reach this only with strings containing a backslash, so arr has at least two
        ' elements and its last one is returned.
        sFileName = IIf(iCount = 0, "", arr(iCount))
        Return sFileName
    End Function

    ' COMMENTS: Trim file path to get only the path info
    Private Function TrimFilePath(ByRef sFilePath As String) As String
        Dim sPath As String
        Dim arrParts() As String
        Dim iLower As Short
        Dim iUpper As Short
        Dim iIndex As Short

        sPath = ""
        arrParts = Split(sFilePath, "\")
        iLower = LBound(arrParts)
        ' Example: "a\b\c.txt" splits into three parts, iUpper is 1, and the loop rebuilds "a\b\".
        iUpper = UBound(arrParts) - 1

        ' rebuild path names:
        If iUpper > LBound(arrParts) Then
            For iIndex = iLower To iUpper
                sPath = sPath & arrParts(iIndex) & "\"
            Next
        End If

        TrimFilePath = sPath

    End Function

    ' COMMENTS: Trim all spaces fro the front and back of the given string
    Private Function TrimSpaces(ByVal sToTrim As String) As String
        Dim iFirstCharPos, iLastCharPos, iStringLen As Integer
        Dim sOut As String

        sOut = sToTrim
        iStringLen = Len(sToTrim)

        If iStringLen > 0 Then
            ' Trim off leading spaces and tabs
            For iFirstCharPos = 1 To iStringLen
                ' Every character with code 32 or below counts as whitespace, so tabs and control
                ' characters are trimmed along with spaces.
                Select Case Asc(Mid(sOut, iFirstCharPos, 1))
                    Case Is > 32    ' first non-whitespace char
                        Exit For
                End Select
            Next
            ' If the string is all whitespace, iFirstCharPos ends past the end and Mid returns "".
            ' The trailing loop is then skipped, and Left with position 0 also gives "". Example:
            ' " ab " becomes "ab".
            sOut = Mid(sOut, iFirstCharPos)

            ' Trim off trailing spaces and tabs
            iStringLen = Len(sOut)
            If iStringLen > 0 Then
                For iLastCharPos = iStringLen To 1 Step -1
                    Select Case Asc(Mid(sOut, iLastCharPos, 1))
                        Case Is > 32    ' first non-whitespace char
                            Exit For
                    End Select
                Next
            End If

            sOut = Microsoft.VisualBasic.Left(sOut, iLastCharPos)
        End If

        TrimSpaces = sOut
    End Function

    ' COMMENTS: Save our attachment to disk
    Public Function Save() As Boolean
        Dim iFileNo As Short
        Dim sFullPath As String = ""

        On Error GoTo saveError

        iFileNo = FreeFile()

        ' get filename
        If Not ResolveFileName(sFullPath) Then
            Exit Function
        End If

        ' delete file if it already exists
        If Dir(sFullPath) <> "" Then
            ' A failed delete is ignored, and error trapping is restored before the file is
            ' opened.
            On Error Resume Next
            System.IO.File.Delete(sFullPath)
            On Error GoTo saveError
        End If

        ' save file to disk
        FileOpen(iFileNo, sFullPath, OpenMode.Binary, OpenAccess.Write)

        FilePut(iFileNo, pbytArrContents)
        FileClose(iFileNo)

        Save = True
        Exit Function

saveError:
        ' Any error stores its description in psError, closes the file number and returns False.
        psError = Err.Description
        FileClose(iFileNo)

        Exit Function
    End Function

    ' Routine to get just the filename from a path
    Function GetFilename(ByRef sPath As String) As String
        ' An error from GetFileName is suppressed, and the function then returns Nothing.
        On Error Resume Next
        Return System.IO.Path.GetFileName(sPath)
    End Function

    Public Shared Function WrapFileInRFC822(ByVal Path As String, ByVal FileToWrap As String, ByVal Filename As String, ByVal ContentType As String, ByRef DestinationMAIFileName As String) As Long

        ' The name is passed through EncodeMIMEHeader with UTF-8 once, then reused in the Subject,
        ' name and filename fields.
        Filename = PriraTo.TransferEncoding.EncodeMIMEHeader(Filename, "UTF-8", False, False)

        ' ByRef: an empty name is replaced by a GUID-based .MAI name, which the caller gets back.
        If DestinationMAIFileName.Length = 0 Then
            DestinationMAIFileName = StoreLibrary.getGUID() & ".MAI"
        End If

        Dim sFileToCreate As String = Path & DestinationMAIFileName

        Dim sFileToWrap As String = Path & FileToWrap

        Dim fsWriter As System.IO.FileStream = New System.IO.FileStream(sFileToCreate, IO.FileMode.Create, IO.FileAccess.Write)

        Dim sw As New StreamWriter(fsWriter)

        ' write the file as MIME content:
        sw.WriteLine("Subject: " & Filename)
        sw.WriteLine("MIME-Version: 1.0")

        sw.WriteLine("Content-Type: " & ContentType & ";")
        sw.WriteLine(vbTab & "name=""" & Filename & """")
        sw.WriteLine("Content-Transfer-Encoding: base64")
        sw.WriteLine("Content-Disposition: attachment;")
        sw.WriteLine(vbTab & "filename=""" & Filename & """")
        ' The blank line ends the header block, and the base64 body follows.
        sw.WriteLine()



        Dim fi2 As System.IO.FileInfo
        fi2 = New IO.FileInfo(sFileToWrap)
        Dim fsReader As System.IO.FileStream
        Try
            fsReader = fi2.OpenRead
        Catch
            ' A missing or unreadable source leaves no open, half-written .MAI file behind.
            sw.Close()
            System.IO.File.Delete(sFileToCreate)
            Throw
        End Try
        ' A VB array bound is the last index, so this array holds one byte more than the file, and
        ' the encode below skips that byte. Example: a 3-byte file gives a 4-element array and 3
        ' encoded bytes.
        Dim bBuf() As Byte = New Byte(fsReader.Length) {}
        fsReader.Read(bBuf, 0, fsReader.Length)
        fsReader.Close()

        Dim sB64 As String

        sB64 = System.Convert.ToBase64String(bBuf, 0, bBuf.Length - 1)
        sB64 = Attachment.Base64ToMIMEString(sB64)

        sw.Write(sB64)
        sw.Flush()
        sw.Close()
        fsWriter.Close()
        Try
            ' The source file is removed once it is wrapped; a failed delete is ignored and 1 is
            ' still returned.
            System.IO.File.Delete(sFileToWrap)
        Catch ex As Exception

        End Try

        Return 1

    End Function

    Public Function FileSave(ByRef oFileUploader As System.Web.UI.HtmlControls.HtmlInputFile, ByVal oUpload As FileUpload, ByRef MAIFileName As String) As Boolean
        Dim sFilePath As String = ""
        Dim b64Body As String = ""

        ' Returns False only when oUpload's folder is missing; errors from saving or wrapping
        ' propagate to the caller.
        If oUpload.ResolveFileName(sFilePath) Then
            If Dir(sFilePath) <> "" Then
                Try
                    System.IO.File.Delete(sFilePath)
                Catch ex As Exception

                End Try
            End If

            oFileUploader.PostedFile.SaveAs(sFilePath)

            ' The saved file is looked up under this object's Path, so it is found only when that
            ' matches oUpload's folder, as when oUpload is this instance. MAIFileName comes back
            ' holding the .MAI name.
            WrapFileInRFC822(Path, oUpload.InternalFileName, oUpload.FileName, oFileUploader.PostedFile.ContentType, MAIFileName)

            Return True
        Else
            Return False
        End If


    End Function

End Class
