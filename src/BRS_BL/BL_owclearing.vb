Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN

Namespace BRS_BL
    ''' <summary>
    ''' Business checks of the outward clearing return screen (OM_owclearing).
    ''' </summary>
    Public Class BL_owclearing

        Private objXMLMsg As New clsXMLMessage
        Private objTTDepr As New StrManip
        Private objBSyGen As New clsWELNONOGEN

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ' The key of fetch V: table and column of each field.
        Private Shared ReadOnly KeyFields As String(,) = {
            {"BRS_tOWClrEntrydtl", "BrID"}, {"BRS_tOWClrEntrydtl", "BRSPrdID"}, {"BRS_tOWClrEntrydtl", "BRSAcctId"},
            {"TBLCONTROL", "FrmDt"}, {"TBLCONTROL", "ToDt"}}

        ''' <summary>
        ''' Fetch V key check: every key field (branch, product, account, from and to date) is filled.
        ''' "-1" when they are; else "0" with the response XML carrying V780 for each empty field, named
        ''' by its caption. strGroupID is the screen's group (FnFetchGroupID); the key is the same for
        ''' every group.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXML As String, ByVal strGroupID As String) As String()
            Try
                Dim strRet(2) As String
                Dim colnEntVar() As Collection
                Dim ds As New DataSet
                Dim strErrMsg As String = "<ERRMSG></ERRMSG>"
                objXMLMsg.FuncGetXMLString(strXML, colnEntVar, ds, strErrMsg, ScrXmlSchema)
                Dim strLang As String = objBSyGen.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strRet(0) = "-1"
                For i As Integer = 0 To KeyFields.GetUpperBound(0)
                    Dim strVal As String = ""
                    If ds.Tables.Contains(KeyFields(i, 0)) AndAlso ds.Tables(KeyFields(i, 0)).Columns.Contains(KeyFields(i, 1)) _
                       AndAlso ds.Tables(KeyFields(i, 0)).Rows.Count > 0 Then
                        strVal = Convert.ToString(ds.Tables(KeyFields(i, 0)).Rows(0).Item(KeyFields(i, 1))).Trim
                    End If
                    If strVal = "" Then
                        Dim strCaption As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, KeyFields(i, 0), KeyFields(i, 1))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V780", "VALIDATION",
                            clsXMLMessage.FnAssgnMsgParam(strCaption, objTTDepr.FNReadResource("V780", strLang, "MSG")), "")
                        strRet(0) = "0"
                    End If
                Next
                If strRet(0) <> "-1" Then strRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, strErrMsg)
                Return strRet
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
