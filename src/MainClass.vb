' Holds uploaded form fields as parallel 1-based arrays of keys and values, with slot 0 unused.
' Friend code fills them through Append, looks a key up with Find and overwrites a value with
' UpdateItem, while public callers read by position through Key and Item. Count is a separate
' counter that only the parameterless Append advances. Text comparison makes Find match keys
' regardless of letter case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports CylaTia.Administration

<ProgIDAttribute("UploadFormDetails_NET.UploadFormDetails")> _
Public Class UploadFormDetails
    Private plCount As Integer
    Private psKeys() As String
    Private psItems() As String
    Private pbInitialized As Boolean

    Public ReadOnly Property Count() As Integer
        Get
            Count = plCount
        End Get
    End Property

    ''' <summary>
    ''' An index below 1 raises error 9, and an index past the last slot returns an empty string, so
    ''' after three keyed appends Key(4) gives "".
    ''' </summary>
    Public Function Key(ByVal Index As Integer) As String
        If Index < 1 Then

            Err.Raise(9)

        ElseIf (Index > UBound(psKeys)) Then

            Key = ""

        Else

            Key = Me.psKeys(Index)

        End If

    End Function

    Public Function Item(ByVal Index As Integer) As String
        If Index < 1 Then

            Err.Raise(9)

        ElseIf (Index > UBound(Me.psItems)) Then

            Item = ""

        Else

            Item = Me.psItems(Index)
        End If

    End Function
    Friend Sub Append()
        plCount = plCount + 1
    End Sub

    Friend Sub Append(ByVal Key As String, ByVal Item As String)

        ' The constructor already made slot 1, so the first pair fills it and each later pair
        ' grows both arrays by one.
        If Not Me.pbInitialized Then
            Me.psKeys(1) = Key
            Me.psItems(1) = Item
            Me.pbInitialized = True


        Else
            Dim nCount As Integer = UBound(Me.psKeys) + 1
            ReDim Preserve Me.psKeys(nCount)
            ReDim Preserve Me.psItems(nCount)
            Me.psKeys(nCount) = Key
            Me.psItems(nCount) = Item
        End If
    End Sub

    ''' <summary>
    ''' Returns the first matching position, or 0 when no key matches.
    ''' </summary>
    Friend Function Find(ByRef sFind As String) As Integer
        Dim iReturn As Integer
        Dim i As Integer
        For i = 1 To UBound(Me.psItems)
            If Me.psKeys(i) = sFind Then
                iReturn = i
                Exit For
            End If
        Next
        Find = iReturn
    End Function

    Friend Sub UpdateItem(ByRef nIndex As Integer, ByRef sItem As String)
        Me.psItems(nIndex) = sItem
    End Sub

    'Clear Collection
    Public Sub New()
        ReDim psKeys(1)
        ReDim psItems(1)
    End Sub
End Class

Namespace DistributionGroup
    Public Class Group
        Inherits CylaTia.Administration.Group

    End Class
    Public Class GroupMember
        Inherits CylaTia.Administration.GroupMember

    End Class
End Namespace
