Imports System.Collections.Generic

Namespace BRS_DAL
    ''' <summary>
    ''' Data layer of the BRS variant of the deposit details screen: the bills waiting for deposit
    ''' over a range of branches; everything else is DAL_BillsDepDetls.
    ''' </summary>
    Public Class DAL_BillsDepDetls_BRS
        Inherits DAL_BillsDepDetls

        ''' <summary>
        ''' FnBRS_sRecStatDetls over the branches FrmBrID..ToBrID (BrID alone when the range is not
        ''' given).
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSAcctID As String, ByVal strFrmBrID As String, ByVal strToBrID As String, ByVal strUptoDate As String, ByVal strDtOfDep As String) As DataSet
            Dim lstCond As New List(Of String)
            Dim lstArgs As New List(Of Object)
            FnAddBrCond(lstCond, lstArgs, "B.BrID", strBrID, strFrmBrID, strToBrID)
            Return FnDepDetlsSel(strUnqID, strBRSAcctID, strUptoDate, strDtOfDep, lstCond, lstArgs)
        End Function
    End Class
End Namespace
