Imports System.Data
Imports WELNONOFRW
Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_BRS
    ''' <summary>
    ''' Data access of the batch open/close screen: the country master (SAM_tCountryMaster), the
    ''' other-bank accounts (CUS_tOthBnkAcct) and the clearing batch entries (BRS_tClearing). Every
    ''' call runs on the connection and transaction of the unique id it is given. Results are
    ''' String(): status in (0) ("-1" success, "0" failure or no data), XML or messages in (1).
    ''' </summary>
    Public Class DAL_Batch_Open_Close

        Dim objTheDll As New FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' The country of a code for the modify fetch: "-1" with a DataSet XML whose table 0
        ''' holds CouCode and CouName, "0" when no country has the code.
        ''' </summary>
        Public Function FuncCUS_sSelEnt(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Dim StrRet(2) As String
            Try
                Dim ds As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT CouCode, CouName FROM SAM_tCountryMaster WHERE CouCode = @p0", strCouCode)
                If ds.Tables(0).Rows.Count = 0 Then
                    StrRet(0) = "0"
                    StrRet(1) = ""
                    Return StrRet
                End If
                StrRet(0) = "-1"
                StrRet(1) = objTheDll.FnDSToXML(ds)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The country of a code for the view fetch; the same lookup as FuncCUS_sSelEnt.
        ''' </summary>
        Public Function FuncCUS_sView(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Return FuncCUS_sSelEnt(strUnqID, strCouCode)
        End Function

        ''' <summary>
        ''' Updates the country of table SAM_tCountryMaster in strXML (name and the modify/approve
        ''' stamps) by CouCode. "-1" when the row was updated, "0" when no country has the code.
        ''' </summary>
        Public Function FuncCUS_sUpdEnt(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim StrRet(2) As String
            Try
                Dim ds As DataSet = objTheDll.FnXMLToDS(strXML)
                Dim dr As DataRow = ds.Tables("SAM_tCountryMaster").Rows(0)
                Dim intRows As Integer = DAComCon.FnExecute(strUnqID, "UPDATE SAM_tCountryMaster SET CouName = @p1, LstModBy = @p2, LstModDt = @p3, LstApprvdBy = @p4, LstApprvdDt = @p5 WHERE CouCode = @p0", _
                    dr("CouCode"), dr("CouName"), dr("LstModBy"), dr("LstModDt"), dr("LstApprvdBy"), dr("LstApprvdDt"))
                StrRet(0) = IIf(intRows > 0, "-1", "0")
                StrRet(1) = ""
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The status of the clearing batch of a branch, date, type and option: the status of its
        ''' latest entry, "" when the batch has none.
        ''' </summary>
        Public Function FuncBRS_sClrStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strClrDate As String, ByVal strClrType As String, ByVal strClrOptn As String) As String
            Try
                Dim objStat As Object = DAComCon.FnScalar(strUnqID, "SELECT ClrStatus FROM BRS_tClearing WHERE BrID = @p0 AND ClrDate = @p1 AND ClrType = @p2 AND ClrOptn = @p3 ORDER BY ClrEntryNo DESC LIMIT 1", _
                    strBrID, strClrDate, strClrType, strClrOptn)
                If objStat Is Nothing OrElse IsDBNull(objStat) Then Return ""
                Return CStr(objStat)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Records an open ("O") or close ("C") of the clearing batch in row 0 of table 0 of
        ''' strXML (BrID, ClrDate, ClrType, ClrOptn, clrstatus). "3" when an open was recorded,
        ''' "4" when a close was recorded, "0" (nothing recorded) for any other status.
        ''' </summary>
        Public Function FuncBRS_sInsClearing(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim StrRet(2) As String
            Try
                Dim dr As DataRow = objTheDll.FnXMLToDS(strXML).Tables(0).Rows(0)
                Dim strStatus As String = dr("clrstatus")
                StrRet(1) = ""
                If strStatus <> "O" And strStatus <> "C" Then
                    StrRet(0) = "0"
                    Return StrRet
                End If
                DAComCon.FnExecute(strUnqID, "INSERT INTO BRS_tClearing (BrID, ClrDate, ClrType, ClrOptn, ClrStatus) VALUES (@p0, @p1, @p2, @p3, @p4)", _
                    dr("BrID"), dr("ClrDate"), dr("ClrType"), dr("ClrOptn"), strStatus)
                StrRet(0) = IIf(strStatus = "O", "3", "4")
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' True when the other-bank account of a branch and customer is in CUS_tOthBnkAcct.
        ''' </summary>
        Public Function FnOthBnkAcctExists(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusId As String) As Boolean
            Try
                Return CInt(DAComCon.FnScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1", strBrID, strCusId)) > 0
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' "-1" when the account of a branch and customer has records waiting for authorisation
        ''' (key "BrID|CusId" in the unauthorised store), so it may be deleted though it is not in
        ''' CUS_tOthBnkAcct yet; "0" otherwise.
        ''' </summary>
        Public Function FnOthBnkseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusId As String) As String
            Try
                Dim objCnt As Object = DAComCon.FnScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tUnAuth WHERE KeyVal = @p0 AND Status = 'P'", strBrID & "|" & strCusId)
                If objCnt IsNot Nothing AndAlso CInt(objCnt) > 0 Then Return "-1"
                Return "0"
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Deletes the other-bank account of a branch and customer once the business rules of the
        ''' menu and operation hold for the request. "-1" when the rules hold (the account row is
        ''' gone), else "0" with the rules' ERRMSG in (1) and nothing deleted.
        ''' </summary>
        Public Function FnDelOthBnkAcct(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strCusId As String, ByVal strLang As String) As String()
            Dim StrRet(2) As String
            Dim objbr As New BRValidation.ClsBRValidation
            Try
                Dim StrLclBR() As String = objbr.FnBrValidation(strMnuID, strXML, strOprtn, strUnqID, strLang)
                If StrLclBR(0) <> "-1" Then
                    StrRet(0) = "0"
                    StrRet(1) = StrLclBR(1)
                    Return StrRet
                End If
                DAComCon.FnExecute(strUnqID, "DELETE FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1", strBrID, strCusId)
                StrRet(0) = "-1"
                StrRet(1) = ""
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class
End Namespace
