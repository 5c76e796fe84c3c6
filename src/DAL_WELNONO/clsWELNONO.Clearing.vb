Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace DAL_WELNONO
    Partial Public Class clsWELNONO
        ''' <summary>
        ''' Puts the record's status into the event variables as evRecStatus, so the response carries
        ''' it: "P" when a change of the record (menu and key value) waits for approval at the branch,
        ''' "O" when it waits at another branch, "A" when none waits. Returns "-1" with the status.
        ''' The status comes from the maker-checker store alone: language, operation and the two
        ''' non-EOD transaction flags are taken for the callers' signature and change nothing.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String,
                                             ByVal strKeyVal As String, ByRef ColnEntVar() As Collection, ByVal strOprtn As String,
                                             ByVal strBrID As String, ByVal strNonEODTxn As String, ByVal strTrnfrBrNonEODTxn As String) As String()
            Try
                Dim strPend() As String = New TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, strMnuID, strKeyVal, strBrID)
                Dim strStatus As String = If(strPend(0) = "-1", "P", If(strPend(0) = "6", "O", "A"))
                If ColnEntVar IsNot Nothing AndAlso ColnEntVar.Length > 0 AndAlso ColnEntVar(0) IsNot Nothing Then
                    If ColnEntVar(0).Contains("evRecStatus") Then ColnEntVar(0).Remove("evRecStatus")
                    ColnEntVar(0).Add(New String() {"evRecStatus", strStatus}, "evRecStatus")
                End If
                Return New String() {"-1", strStatus}
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
