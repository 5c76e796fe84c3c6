Namespace BRS_DAL
    ''' <summary>
    ''' Data layer of the BRS variant of the deposit details screen. It lists the bills of a range
    ''' of originating branches; everything else is DAL_BillsDepDetls.
    ''' </summary>
    Public Class DAL_BillsDepDetls_BRS
        Inherits DAL_BillsDepDetls

        ''' <summary>
        ''' As the five-argument lookup, limited to bills whose originating branch lies between
        ''' strFrmBrID and strToBrID.
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSAcctID As String, ByVal strFrmBrID As String, ByVal strToBrID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String) As DataSet
            Try
                Return FnSelDepDetls(strUnqID, strBrID, strBRSAcctID, strUptoDate, strDtOfDep, strFrmBrID, strToBrID)
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
