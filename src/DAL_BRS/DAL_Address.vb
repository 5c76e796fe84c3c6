Namespace DAL_BRS
    ''' <summary>
    ''' The class declares no members, so it has only those inherited from Object.
    ''' </summary>
    Public Class DAL_Address
    End Class
End Namespace
