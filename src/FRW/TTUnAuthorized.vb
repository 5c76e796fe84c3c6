Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTUnAuthorized
    ''' <summary>
    ''' The maker-checker store. A maker's save is kept in SAM_tUnAuth under the menu and the
    ''' screen's key value until a checker approves or rejects it. Status "P" is pending, "A"
    ''' approved. Every call runs on the connection and transaction of strUnqID.
    ''' </summary>
    Public Class TTUnAuthorized
        Private Const PendingSql As String = "SELECT ScrXML, PK_ID, MnuId, KeyVal, BrId, DispFld, MakerId, MakerDt, Status FROM SAM_tUnAuth WHERE MnuId = @p0 AND KeyVal = @p1"

        ''' <summary>
        ''' "0" when the menu needs no checker (SAM_tMnuAuth.AuthReqd = 'N'), else "1".
        ''' </summary>
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim objReqd As Object = DAComCon.FnScalar(strUnqID, "SELECT AuthReqd FROM SAM_tMnuAuth WHERE MnuId = @p0", strMnuID)
            Return New String() {If(objReqd = "N", "0", "1"), ""}
        End Function

        ''' <summary>
        ''' "-1" with the pending record (column 0 of its row is the stored screen XML), "0" when
        ''' none is pending for the key, "6" when the pending record belongs to another branch.
        ''' </summary>
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, PendingSql & " AND Status = 'P'", strMnuID, strKeyVal)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            If ds.Tables(0).Rows(0)("BrId") <> strBrID Then Return New String() {"6", ""}
            Return New String() {"-1", ds.GetXml()}
        End Function

        ''' <summary>
        ''' The pending record with the given PK_ID, in the shape FnFetchFrmUnAuth returns.
        ''' </summary>
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT ScrXML, PK_ID, MnuId, KeyVal, BrId, DispFld, MakerId, MakerDt, Status FROM SAM_tUnAuth WHERE PK_ID = @p0", strPKID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", ds.GetXml()}
        End Function

        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strScrXML As String) As String()
            DAComCon.FnExecute(strUnqID, "INSERT INTO SAM_tUnAuth (MnuId, KeyVal, BrId, DispFld, ScrXML, MakerId, MakerDt, Status) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 'P')", strMnuID, strKeyVal, strBrID, strDispFld, strScrXML, strUsrID, strDtTime)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Replaces the stored screen of the pending record; "0" when none is pending for the key.
        ''' </summary>
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String, ByVal strDispFld As String, ByVal strScrXML As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Dim intRows As Integer = DAComCon.FnExecute(strUnqID, "UPDATE SAM_tUnAuth SET BrId = @p2, DispFld = @p3, ScrXML = @p4, MakerId = @p5, MakerDt = @p6 WHERE MnuId = @p0 AND KeyVal = @p1 AND Status = 'P'", strMnuID, strKeyVal, strBrID, strDispFld, strScrXML, strUsrID, strDtTime)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Marks the pending record approved. "1" approved (maker and checker differ), "2" the
        ''' checker is the maker, "3" no record for the key, "4" the record is no longer pending
        ''' and the checker is not its maker, "5" it is no longer pending and the checker is its maker.
        ''' </summary>
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, PendingSql & " ORDER BY PK_ID DESC", strMnuID, strKeyVal)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"3", ""}
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim blnSameUsr As Boolean = (dr("MakerId") = strUsrID)
            If dr("Status") <> "P" Then Return New String() {If(blnSameUsr, "5", "4"), ""}
            If blnSameUsr Then Return New String() {"2", ""}
            DAComCon.FnExecute(strUnqID, "UPDATE SAM_tUnAuth SET Status = 'A', CheckerId = @p1, CheckerDt = @p2 WHERE PK_ID = @p0", dr("PK_ID"), strUsrID, strDtTime)
            Return New String() {"1", dr("ScrXML")}
        End Function

        ''' <summary>
        ''' Drops the record of the key, pending or approved, once the approval has been applied.
        ''' </summary>
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String) As String()
            DAComCon.FnExecute(strUnqID, "DELETE FROM SAM_tUnAuth WHERE MnuId = @p0 AND KeyVal = @p1", strMnuID, strKeyVal)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' A checker's reject drops the pending record; "0" when none is pending for the key.
        ''' </summary>
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strBrID As String) As String()
            Dim intRows As Integer = DAComCon.FnExecute(strUnqID, "DELETE FROM SAM_tUnAuth WHERE MnuId = @p0 AND KeyVal = @p1 AND Status = 'P'", strMnuID, strKeyVal)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Removes every record of the menu and key, e.g. before the record itself is deleted.
        ''' </summary>
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKeyVal As String, ByVal strLang As String) As String()
            Return FnDeleteUnAuth(strUnqID, strMnuID, strKeyVal, "")
        End Function
    End Class
End Namespace
