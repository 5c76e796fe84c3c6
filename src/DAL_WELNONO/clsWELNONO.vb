Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace DAL_WELNONO
    ''' <summary>
    ''' Shared services of the bank system: list items, transaction ids and the connection string.
    ''' </summary>
    Partial Public Class clsWELNONO

        Public Function FuncInitComp() As String
            Return "-1"
        End Function

        Public Function GetCnStr() As String
            Return WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()
        End Function

        ''' <summary>
        ''' The list items of a purpose from SAM_tListItem (ItemCode, ItemDesc) in their order.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colParamName As Collection, ByVal colParam As Collection) As DataSet
            Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT ItemCode, ItemDesc FROM SAM_tListItem WHERE Purpose = @p0 ORDER BY SortOrder, ItemCode", strPurpose)
            ds.Tables(0).TableName = strPurpose
            Return ds
        End Function

        ''' <summary>
        ''' The next transaction id of a purpose for the branch, not yet taken: {"-1", id}.
        ''' </summary>
        Public Function FuncGetTxnID(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strBusnsDt As String) As String()
            Return New String() {"-1", New DAComCon_SeqCreator().GetValue(strUnqID, strPurpose, strBrID)}
        End Function

        ''' <summary>
        ''' Takes the id read by FuncGetTxnID and advances the sequence: {"-1", id taken}.
        ''' </summary>
        Public Function FuncSetTxnID(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strValue As String, ByVal strBusnsDt As String) As String()
            Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New DAComCon_SeqCreator().SetNextValue(strUnqID, strValue, strPurpose, "", strBrID))
            Return New String() {"-1", ds.Tables(0).Rows(0)("Value")}
        End Function
    End Class
End Namespace
