Public Class ASPNode
    Public Key As String = ""
    Public Text As String = ""
    Public Image As String = ""
    Public ExpandedImage As String = ""
    Public URL As String = ""
    Public Target As String = ""
    Public ToolTipText As String = ""
    Public DHTML As String = ""
    Public CheckBoxDHTML As String = ""
    Public CSS_Class As String = ""
    Public ForeColor As String = ""
    Public Bold As Boolean
    Public Checked As Boolean
    Public HasCheckBox As Boolean
    Public Expanded As Boolean
    Public Children As Integer
    Public Level As Integer
    Public Parent As ASPNode
    Public Relative As String = ""
    Public LastNode As Boolean
    Public Index As Integer
    Public ReIndex As Integer
    Public FullPath As String = ""
    Public URLNavigateTree As Boolean
    Public URLKeepTreeState As Boolean
    Public IsInQueryString As Boolean

    Public Sub Unload()
    End Sub
End Class
