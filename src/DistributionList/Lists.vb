Imports CylaTia.Administration

Namespace DistributionList
    ''' <summary>
    ''' Adds nothing to Administration.List but a public parameterless constructor that calls the
    ''' base one; ListMember below does the same for its base.
    ''' </summary>
    Public Class List
        Inherits Administration.List

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Public Class ListMember
        Inherits Administration.ListMember

        Public Sub New()
            MyBase.New
        End Sub
    End Class
End Namespace
