' Serves one screen's fetch, save, delete, page-initialise and list requests, each received and
' answered as an XML message. Every public entry point first calls FnAssgnEvToStr, which copies
' the event header into instance fields: operation tag, user, language, business date, connection
' key and connection string. The entry point then branches on the operation tag in strOPRTN.
' Results go back in a string array whose slot 0 is a status code and slot 1 is the rebuilt XML
' with the messages collected in StrErrMsg. The connection keyed by strUnqID is opened per call
' and closed in Finally, and TxnFlag tells Finally whether a transaction is still open and must be
' rolled back.
Imports System.Data
Imports System
Imports System.Data.SqlClient
Imports WELNONOFRW
Imports TTDataAccess.FRW.TTDataAccess
Imports OM_Reports.FRW.ClsReports
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_BRS

Namespace OM_BRS
    Public Class OM_Batch_Open_Close

        ''' <summary>
        ''' Each array has upper bound 2, so three slots, but only 0 (status, "-1" meaning success)
        ''' and 1 (XML payload or message block) are read.
        ''' </summary>
        Dim StrRet(2), StrLclRet(2) As String
        Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, StringXml, strScrMVal, strTblName, strConn, strUnqID, strPkid, strDtTime, strscreenxml As String
        Dim ColnEntVar() As Collection
        Dim _ScrXmlSchema, _ScrXmlCaption As String
        ''' <summary>
        ''' Message accumulator: FuncAppendMessage returns it with one more entry, and branches that
        ''' fail replace it with the message block returned by a called routine.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Dim dsobj As New DataSet
        Dim ds, dssel, dsun As New DataSet
        Dim objTheDll As New FRW.TTDeveloper.StrManip
        Dim objDraft As New FRW.TTDraft.DAL_Draft
        Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
        Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Set to True right after a transaction begins and back to False after an explicit commit
        ''' or rollback; the Finally blocks roll back only while it is still True.
        ''' </summary>
        Dim TxnFlag As Boolean
        Dim objdal As New DAL_Batch_Open_Close
        Dim objbr As New BRValidation.ClsBRValidation
        Dim StrBrid, StrCusId As String
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
        Dim objBConfg As New FRW.CBS_Config.CBS_Config
        Dim strLang As String
        Dim objDATxn As New DAComCon
        Dim objbl As New BL_BRS.BL_Batch_Open_CLose
        Dim strbusnsdt, _ParentMnuId, _ParentScrId, _ParentXML, StrOprBrId As String
        Dim objadd As New DAL_Address
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim strctrltype, strlctrloptn, StrDispFld As String
        Dim dsStat As New DataSet
        Dim StrRetLcl(2), StrLclBR(2), Ret(2) As String
        Dim dsDesc As New DataSet
        Dim StrCommitFld As String
        Dim dsRtn, dsDes As New DataSet
        Dim StrEdit As String

        ''' <summary>
        ''' Handles the read tags: "N" previews a new country code, while "M" and "V" look up an
        ''' existing code and copy its code and name into the reply. Status "-1" means the record
        ''' was found or prepared, and "0" means the lookup returned nothing and V017 was added.
        ''' </summary>
        Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim ErrMsg As Exception
            Try
                ' Must run first, because strOPRTN, strUnqID, strConn and strLang are only filled
                ' here.
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    Case "N"
                        ' The code is only read from the "CONMT" sequence and is not consumed;
                        ' FnSetAutoNum in the "MC" branch of FnSetToDB is what advances it.
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = FnGetAutoNum(strUnqID, "CONMT", "")
                        objDATxn.FuncCloseConnection(strUnqID)
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                    Case "M"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        Dim strCouCode As String = dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode")

                        ' A status of "0" from the lookup ends the call at once with V017;
                        ' otherwise its slot 1 holds XML with the stored row.
                        StrLclRet = objdal.FuncCUS_sSelEnt(strUnqID, strCouCode)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If
                        dsDes = objTheDll.FnXMLToDS(StrLclRet(1))
                        ' An empty result with no tables is treated like a failed lookup. Only the
                        ' first row's CouCode and CouName are copied back.
                        If dsDes.Tables.Count > 0 Then
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = dsDes.Tables(0).Rows(0)("CouCode")
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouName") = dsDes.Tables(0).Rows(0)("CouName")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        End If
                    Case "V"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        Dim strCouCode As String = dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode")

                        ' Same flow as "M" but through the view lookup, so a mismatch between the
                        ' two data routines shows up only on one tag.
                        StrLclRet = objdal.FuncCUS_sView(strUnqID, strCouCode)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If
                        dsDes = objTheDll.FnXMLToDS(StrLclRet(1))
                        If dsDes.Tables.Count > 0 Then
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = dsDes.Tables(0).Rows(0)("CouCode")
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouName") = dsDes.Tables(0).Rows(0)("CouName")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        End If
                End Select
                ' Rebuilt after the Select so the returned XML reflects every value written into
                ' dsRtn above.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Return StrRet
            Catch ErrMsg
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Saves data: "E" inserts a clearing record after a status check and business-rule
        ''' validation, and "MC" updates the record with approval and modification audit fields
        ''' inside a transaction. Status "-1" means success, "0" means a validation or update
        ''' failure, and "1" means the insert returned a code other than 3 or 4.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim StrRowErr As String = "N"
            Dim StrEdit As String = "Y"
            Dim StrErr As String = "E"
            Dim StrPKVal, stat, CLrtyp, CLroptn, CLrdt, CLrstat, StrSqlSelect1 As String
            Dim dsmast, ChkParentData As New DataSet
            Dim strClrstat(2), StrSelRefRet(2) As String
            Dim ErrMsg As Exception
            Dim strRefRet As String
            StrCommitFld = "-1"
            strRefRet = "-1"
            StrRet(0) = "-1"

            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

                objDATxn.FuncCreateConnection(strUnqID, strConn)

                Select Case strOPRTN

                    Case "E"

                        CLroptn = dsRtn.Tables(0).Rows(0).Item("ClrOptn")
                        CLrtyp = dsRtn.Tables(0).Rows(0).Item("ClrType")
                        CLrdt = dsRtn.Tables(0).Rows(0).Item("BrID")
                        CLrdt = dsRtn.Tables(0).Rows(0).Item("ClrDate")
                        CLrstat = dsRtn.Tables(0).Rows(0).Item("clrstatus")

                        ' Status check: "-1" lets the insert proceed, "1" yields V443 and "2"
                        ' yields V444.
                        StrLclRet = objbl.FnchkStat(strUnqID, XMLStr, _ScrXmlSchema)

                        ' Parses the XML into dsRtn again and serialises it, so the rule check and
                        ' the insert both receive the same strXML.
                        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                        strXML = objTheDll.FnDSToXML(dsRtn)
                        StrLclBR = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang)
                        If StrLclBR(0) = "-1" Then
                            If StrLclRet(0) = "-1" Then
                                ' The insert result replaces StrRet; codes "3" and "4" both commit
                                ' and report success, differing only in message V448 or V449.
                                StrRet = objdal.FuncBRS_sInsClearing(strUnqID, strXML, AllowOverride)

                                If StrRet(0) = "3" Then
                                    objDATxn.FuncCommitTransaction(strUnqID)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V448", "Validation", objTheDll.FNReadResource("V448", "en-US", "MSG"))
                                    StrLclRet(0) = "-1"
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                    Return StrLclRet
                                ElseIf StrRet(0) = "4" Then
                                    objDATxn.FuncCommitTransaction(strUnqID)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V449", "Validation", objTheDll.FNReadResource("V449", "en-US", "MSG"))
                                    StrLclRet(0) = "-1"
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                    Return StrLclRet
                                End If
                                ' Any other insert code returns status "1" with XML built from
                                ' dsobj, the event dataset, not from dsRtn.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet

                            ElseIf StrLclRet(0) = "1" Then
                                ' Messages on this path are read with the fixed culture "en-us",
                                ' not the user's strLang.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V443", "validation", objTheDll.FNReadResource("V443", "en-us", "MSG"))
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Return StrLclRet
                            ElseIf StrLclRet(0) = "2" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V444", "validation", objTheDll.FNReadResource("V444", "en-us", "MSG"))
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Return StrLclRet
                            End If
                        Else
                            ' A rule failure hands its message block back unchanged, with status
                            ' "0".
                            StrErrMsg = StrLclBR(1)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                    Case "MC"
                        ' Each call adds a new string column to SAM_tCountryMaster; a second call
                        ' with the same name on the same dataset throws, because
                        ' DataColumnCollection rejects duplicate names.
                        FnAssignToDS(dsRtn, "LstApprvdDt", strDtTime)
                        FnAssignToDS(dsRtn, "LstApprvdBy", strUsrID)
                        FnAssignToDS(dsRtn, "LstModDt", strDtTime)
                        FnAssignToDS(dsRtn, "LstModBy", strUsrID)

                        ' TxnFlag is raised immediately, so an exception from the update or the
                        ' sequence call is rolled back in Finally.
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        strXML = objTheDll.FnDSToXML(dsRtn)
                        StrLclRet = objdal.FuncCUS_sUpdEnt(strUnqID, strXML, AllowOverride)

                        If StrLclRet(0) = "-1" Then
                            ' On success the "CONMT" sequence is advanced under the same strUnqID
                            ' before the commit.
                            Dim strCouCode As String = FnSetAutoNum(strUnqID, "CONMT", "")
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"))
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        Else
                            ' The transaction is not closed here; TxnFlag is still True, so
                            ' Finally rolls the update back.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"))
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If

                End Select
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Return StrRet
            Catch ErrMsg
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        End Function

        ''' <summary>
        ''' Deletes another-bank account record under a transaction. A record that fails FnRecValdtn
        ''' can still be deleted if FnOthBnkseditChk returns "-1". Unauthorised records for the key
        ''' are removed first, then the account itself, and the commit happens only when every step
        ''' returned "-1".
        ''' </summary>
        Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
            Dim ErrMsg As Exception
            Dim CommitFld As Boolean
            Dim strSalutation As String
            Try
                StrRet(0) = "-1"
                StrLclRet(0) = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
                ' Both tables CUS_tOthBnkAcct and SAM_tCountryMaster must be present with a first
                ' row, or these lookups throw before any connection opens.
                StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0)("DCusId")

                StrBrid = dsRtn.Tables("SAM_tCountryMaster").Rows(0)("BrID")
                StrCusId = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0)("CusId")
                ' Screen key passed to the unauthorised-record cleanup, for example BrID "01" and
                ' CusId "C100" give "01|C100".
                strScrMVal = StrBrid & "|" & StrCusId
                dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt") = strbusnsdt
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' The transaction begins before the tag check, so for a tag other than "D" it
                ' stays open and Finally rolls it back.
                objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                Select Case strOPRTN
                    Case "D"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            ' StrCommitFld becomes "0" on the first failing step and is never set
                            ' back, so one failure forces a rollback below.
                            If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' Only the single status value is assigned here; slot 1 keeps the
                            ' validation result's content.
                            StrLclRet(0) = objdal.FnOthBnkseditChk(strUnqID, StrBrid, StrCusId)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                    If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                                    If StrLclRet(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                        StrLclRet(1) = StrErrMsg
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            End If
                        End If

                        ' Both branches clear TxnFlag because the transaction is already closed,
                        ' so Finally does not roll back a second time.
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                End Select

                ' The returned status is whatever the last delete step left in StrLclRet(0).
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                StrRet(0) = StrLclRet(0)
                Return StrRet
            Catch ErrMsg
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Builds the initial page XML, defaulting the clearing date to the event's business date
        ''' and the branch to the user's operating branch.
        ''' </summary>
        Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strErrMsggs As String = "<ERRMSG></ERRMSG>"
                Dim StrRtnMsg As String
                Dim ds, dsrt As New DataSet
                Dim strsqlstr As String
                Dim strValue As String = ""
                Dim StrSelScr As String
                Dim inprw As Integer
                Dim StrColAlias As String
                Dim strval As String
                ' This local array hides the class field, so the page reply never touches the
                ' shared StrRet.
                Dim StrRet(2) As String

                ds.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                ' StrOprBrId, used on the next line, is only set by FnAssgnEvToStr on the line
                ' above, so the order of these calls matters.
                ds.Tables("Table").Rows(0)("ClrDate") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ds.Tables("Table").Rows(0)("BrID") = StrOprBrId

                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reads the next sequence value for a purpose without advancing it. It returns Nothing
        ''' when the first table has no rows, and throws if the reply has no table.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim ds, dsTmp As New DataSet
            Dim strValue As String
            Try
                With objSeqGen
                    ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If ds.Tables(0).Rows.Count > 0 Then
                        strValue = ds.Tables(0).Rows(0)("Value")
                        Return strValue
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Parses the event header into dsTmp and fills the payload into DS. It then sets the
        ''' shared request fields and builds strUnqID from user, screen and timestamp with all
        ''' spaces removed, for example "U1", "S2" and "A B" give "U1S2AB". Every connection and
        ''' transaction call in this class is keyed by that value.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

            Try
                Dim dsTmp As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, dsTmp, DS, StrErrMsg)
                strScrID = dsTmp.Tables(0).Rows(0)("evScrId")
                strUsrID = dsTmp.Tables(0).Rows(0)("evUsrId")
                strLang = dsTmp.Tables(0).Rows(0)("evUsrBrwLang")
                strOPRTN = dsTmp.Tables(0).Rows(0)("evOprtnTag")
                strMnuID = dsTmp.Tables(0).Rows(0)("evMnuId")
                strbusnsdt = dsTmp.Tables(0).Rows(0)("evBusnsDt")
                strDtTime = dsTmp.Tables(0).Rows(0)("evDateTime")
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = dsTmp.Tables(0).Rows(0)("evBrId")
                strConn = objBConfg.GetCnStr

            Catch ex As Exception
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Adds a string column to SAM_tCountryMaster and writes the same value into it on every
        ''' row, counting rows from the first table of the dataset.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim i As Integer
            Try
                DSet.Tables("SAM_tCountryMaster").Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tCountryMaster").Rows(i)(ItmName) = ItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reads the next value for a purpose, then asks the sequence to store it. If the store
        ''' reports Changed other than "0", the value it returns is used instead. For example, a
        ''' read of 15 followed by Changed "1" and Value 16 returns 16. Nothing is returned when the
        ''' read has no table or row.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim strChexLasUti As String
            Dim ds, dsTmp As New DataSet
            Dim strValue As String
            Try

                With objSeqGen
                    ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            strValue = ds.Tables(0).Rows(0)("Value")
                            ' The Changed check reads the first row of dsTmp, so a store reply
                            ' with no rows throws.
                            dsTmp = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID))
                            If dsTmp.Tables(0).Rows(0)("Changed") <> "0" Then
                                strValue = dsTmp.Tables(0).Rows(0)("Value")
                            End If
                            Return strValue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim strretval As String
            Dim col As New Collection
            Dim col1 As New Collection
            Dim dsitmln As New DataSet
            Try

                Select Case strPurpose

                    Case "BSOPR"

                    Case "CY"

                End Select

                ' Fills the shared request fields and the class-level ds before the list lookup,
                ' which needs strUnqID.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objsys.FuncInitComp()
                ' The lookup receives two empty collections, so only the connection key and
                ' strPurpose select the list.
                dsitmln = objsys.FnRtnListItem(strUnqID, strPurpose, col1, col)
                strretval = objTheDll.FnDSToXML(dsitmln)
                Return strretval
            Catch ex As Exception
                Throw
            Finally
                ' Only the local reference is cleared; the XML string has already been produced.
                dsitmln = Nothing
            End Try

        End Function


        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Schema passed to every XML parse in this class and copied to objbl before its
        ''' validations run.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

    End Class

End Namespace
