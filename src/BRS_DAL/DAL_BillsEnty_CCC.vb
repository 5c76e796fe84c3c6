Imports System.Collections.Generic

Namespace BRS_DAL
    ''' <summary>
    ''' Bills status of the collection centre: the family's data access (DAL_BillsEnty) plus the
    ''' bill list over a range of branches and deposit dates.
    ''' </summary>
    Public Class DAL_BillsEnty_CCC
        Inherits DAL_BillsEnty

        ''' <summary>
        ''' FnBRS_sRecStatDetls over the branches FrmBrID..ToBrID (BrID alone when the range is not
        ''' given) and, when given, the deposit dates FromDate..ToDate.
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrmBrID As String, ByVal strToBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDate As String, ByVal strFromDate As String, ByVal strToDate As String, ByVal strMnuID As String) As DataSet
            Dim lstCond As New List(Of String)
            Dim lstArgs As New List(Of Object)
            FnAddBrCond(lstCond, lstArgs, "BrID", strBrID, strFrmBrID, strToBrID)
            If strFromDate <> "" And strToDate <> "" Then
                FnAddCond(lstCond, lstArgs, "InstrDepDt >= @p{0}", strFromDate)
                FnAddCond(lstCond, lstArgs, "InstrDepDt <= @p{0}", strToDate)
            End If
            Return FnRecStatSel(strUnqID, strPrdID, strAcctID, strUptoDate, strMnuID, lstCond, lstArgs)
        End Function
    End Class
End Namespace
