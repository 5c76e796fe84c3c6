' Builds the rows of a "TransactionDetails" table that holds journal-voucher entries for a
' settlement. Ledger-side entries come from dsxml, an opposite-side entry from dsOppxml, a
' preclose entry from dblPreClose, and paired entries for commission and OB charges from the third
' table of dsComm and dsOBChrg. Every builder appends a row and fills it through FnAssignToDS3,
' which creates the string columns only while filling row index 0. So FnGetFASXml must run first,
' on a DataSet whose first table becomes TransactionDetails, and the later builders only append.
' Each builder catches its own failure, records the current instrument through ProcFailedInstrNo
' and returns False, while the ID and sequence helpers rethrow.
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW

Imports DALOMBILLDEPDETLS = WELNONO.DAL_BRS.OM_BillsDepDetls

Namespace BRS_OM
 
Partial Public Class OM_BillsDepDetls

#Region "Generating FAS Xmls For Settlement"
    ''' <summary>
    ''' Appends one TransactionDetails row per DetailLdgr row of dsxml. Branch, product, account,
    ''' currency and Ldgr come from the HeaderLdgr row, and GL head, side and amount come from each
    ''' detail row. The table is created on the first pass, and True is returned once the loop
    ''' finishes.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim DRNew As DataRow
        Dim NewColumns As DataColumnCollection
        Dim RwCnt As Integer
        Dim TempInt As Integer
        Dim NewCol As System.Type

        Try
            Dim i As Integer
            ' When dblPreClose is negative, the last detail row is left out here;
            ' FnGetPreCloseFASXml reads that same last row's GL head and type but posts
            ' dblPreClose as the amount. Example: 3 detail rows with dblPreClose -5 give RwCnt 1,
            ' so only rows 0 and 1 are written.
            If dblPreClose < 0 Then
                RwCnt = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                RwCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If
            ' With no detail rows RwCnt is -1 or -2, so the body never runs, the table is never
            ' added and the method still returns True. Later builders that look up
            ' TransactionDetails by name then throw into their Catch.
            For i = 0 To RwCnt

                ' Tables.Add throws if dsfas already has a table with this name. FnAssignToDS3
                ' writes to Tables(0), so this must also be the first table in dsfas.
                If i = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' The new row's index equals the count before Add. On the first pass it is 0,
                ' which makes FnAssignToDS3 create each column before filling it.
                TempInt = dsfas.Tables("TransactionDetails").Rows.Count
                DRNew = dsfas.Tables("TransactionDetails").NewRow()
                dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
                NewColumns = dsfas.Tables("TransactionDetails").Columns
                With NewColumns

                    ' Header values always come from HeaderLdgr row 0, so that row must exist or
                    ' the Catch is taken.
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, TempInt)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, TempInt)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, TempInt)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, TempInt)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i)("OptnID"), 0, TempInt)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, TempInt)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, TempInt)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TempInt)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, TempInt)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i)("TxnType"), 0, TempInt)

                    ' Only "D" puts the amount in DrAmt; any other value, not just "C", puts it in
                    ' CrAmt, and the unused side gets the string "0".
                    If dsxml.Tables("DetailLdgr").Rows(i)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, TempInt)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, TempInt)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, TempInt)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, TempInt)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, TempInt)
                    FnAssignToDS3(dsfas, "Narration", "", 0, TempInt)

                    ' Only the row at the final DetailLdgr index is marked "INT", and only when a
                    ' commission charge exists. When dblPreClose is negative that index lies
                    ' outside the loop, so every row gets the header's Ldgr value.
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, TempInt)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, TempInt)
                    End If
                End With
                TempInt = TempInt + 1
            Next i

            FnGetFASXml = True

        Catch Ex As Exception
            ' A row added before the failure stays in the table, partly filled.
            ProcFailedInstrNo(InstrNo)
            FnGetFASXml = False
        End Try
    End Function

    ''' <summary>
    ''' Appends one row for the preclose amount, using the last DetailLdgr row's GL head and
    ''' transaction type and the same header fields as FnGetFASXml. The table and its columns must
    ''' already exist, because TempInt is then above zero and FnAssignToDS3 adds no columns.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim DRNew As DataRow
        Dim NewColumns As DataColumnCollection
        Dim RwCnt As Integer
        Dim TempInt As Integer
        Dim NewCol As System.Type

        Try
            TempInt = dsfas.Tables("TransactionDetails").Rows.Count
            ' Index of the last detail row, the one FnGetFASXml leaves out when dblPreClose is
            ' negative.
            RwCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1

            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns
            With NewColumns

                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, TempInt)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, TempInt)
                FnAssignToDS3(dsfas, "VchNo", "", 0, TempInt)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, TempInt)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(RwCnt)("OptnID"), 0, TempInt)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, TempInt)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, TempInt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TempInt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TempInt)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(RwCnt)("TxnType"), 0, TempInt)
                ' Same side rule as the ledger rows: "D" debits dblPreClose and anything else
                ' credits it, with the value written as it stands.
                If dsxml.Tables("DetailLdgr").Rows(RwCnt)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, TempInt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TempInt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TempInt)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, TempInt)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, TempInt)
                FnAssignToDS3(dsfas, "Narration", "", 0, TempInt)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, TempInt)
            End With

            FnGetPreCloseFASXml = True

        Catch Ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetPreCloseFASXml = False
        End Try
    End Function

    ''' <summary>
    ''' Appends a single opposite-side row built only from the first DetailLdgr row and the
    ''' HeaderLdgr row of dsOppxml; further detail rows there are not read. Narration is a single
    ''' space here rather than the empty string used by the other ledger builders.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean

        Dim DRNew As DataRow
        Dim NewColumns As DataColumnCollection
        Dim RwCnt As Integer

        Dim NewCol As System.Type

        Try
            ' Index of the row about to be added. It must be above 0 for the existing columns to
            ' be reused, so TransactionDetails must already hold rows.
            RwCnt = dsfas.Tables("TransactionDetails").Rows.Count
            'Oppsite Side of Accouting Entry for first Ledger
            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns
            With NewColumns

                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, RwCnt)
                FnAssignToDS3(dsfas, "VchNo", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RwCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, RwCnt)

                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, RwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, RwCnt)
                FnAssignToDS3(dsfas, "Narration", " ", 0, RwCnt)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, RwCnt)

            End With

            FnGetFASOppXml = True

        Catch Ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetFASOppXml = False
        End Try

    End Function

    ''' <summary>
    ''' Appends two rows for the commission charge, each copied field by field from rows 0 and 1 of
    ''' dsComm's third table, with dblCommChrg as the amount in both. Only ValDt, AvalDt and the
    ''' amount come from elsewhere. dsComm needs at least three tables and two rows in the third,
    ''' otherwise indexing throws and the method returns False.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim DRNew As DataRow
        Dim DRComm As DataRow
        Dim NewColumns As DataColumnCollection
        Dim RwCnt As Integer
        Dim strcomminstrSts As String
        Dim strcommsubInstrNo As String
        Dim strTotasAmtFinancede As String
        Dim NewCol As System.Type

        Try

            ' Counted on Tables(0), which must be TransactionDetails. Example: with 4 rows already
            ' present, the two charge rows land at indexes 4 and 5.
            RwCnt = dsfas.Tables(0).Rows.Count
            DRComm = dsComm.Tables(2).Rows(0)

            'Debit Entry For Commission Charges
            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns

            With NewColumns
                FnAssignToDS3(dsfas, "OprtngBrID", DRComm("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchType", DRComm("VchType"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchNo", DRComm("VchNo"), 0, RwCnt)
                FnAssignToDS3(dsfas, "PrdID", DRComm("PrdID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", DRComm("GLHeadID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctID", DRComm("AcctID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", DRComm("AcctBrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RwCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "TxnType", DRComm("TxnType"), 0, RwCnt)

                ' Here "C" credits and any other type debits, the reverse default of the ledger
                ' rows, which test for "D". The side follows each source row's TxnType, not the
                ' label in the comment above.
                If DRComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, RwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RwCnt)

                End If

                FnAssignToDS3(dsfas, "CyID", DRComm("CyID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "Narration", DRComm("Narration"), 0, RwCnt)
                FnAssignToDS3(dsfas, "InitFrom", DRComm("InitFrom"), 0, RwCnt)
            End With


            'Credit Entry For Comm Chrgs GL To IGST GL For Ldgr 
            RwCnt = dsfas.Tables(0).Rows.Count
            ' RwCnt was recounted after the first Add, so this row's index is one past the
            ' previous row's.
            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns
            DRComm = dsComm.Tables(2).Rows(1)
            With NewColumns

                FnAssignToDS3(dsfas, "OprtngBrID", DRComm("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchType", DRComm("VchType"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchNo", DRComm("VchNo"), 0, RwCnt)
                FnAssignToDS3(dsfas, "PrdID", DRComm("PrdID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", DRComm("GLHeadID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctID", DRComm("AcctID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", DRComm("AcctBrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RwCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "TxnType", DRComm("TxnType"), 0, RwCnt)

                If DRComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, RwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RwCnt)

                End If

                FnAssignToDS3(dsfas, "CyID", DRComm("CyID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "Narration", DRComm("Narration"), 0, RwCnt)
                FnAssignToDS3(dsfas, "InitFrom", DRComm("InitFrom"), 0, RwCnt)
            End With

            FnFormCommRecpt = True

        Catch Ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormCommRecpt = False
        End Try
    End Function
    ''' <summary>
    ''' Same two-row pattern as FnFormCommRecpt, drawn from rows 0 and 1 of dsOBChrg's third table
    ''' with dblOBChrg as the amount. It has the same table and row preconditions and the same rule:
    ''' "C" credits, anything else debits.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim DRNew As DataRow
        Dim DROB As DataRow
        Dim NewColumns As DataColumnCollection
        Dim RwCnt As Integer
        Dim strOBinstrSts As String
        Dim strOBsubInstrNo As String
        Dim strTotasAmtFinancede As String
        Dim NewCol As System.Type

        Try

            RwCnt = dsfas.Tables(0).Rows.Count

            'Debit Entry for OB Charges
            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns
            DROB = dsOBChrg.Tables(2).Rows(0)
            With NewColumns

                FnAssignToDS3(dsfas, "OprtngBrID", DROB("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchType", DROB("VchType"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchNo", DROB("VchNo"), 0, RwCnt)
                FnAssignToDS3(dsfas, "PrdID", DROB("PrdID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", DROB("GLHeadID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctID", DROB("AcctID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", DROB("AcctBrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RwCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "TxnType", DROB("TxnType"), 0, RwCnt)

                If DROB("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, RwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RwCnt)

                End If

                FnAssignToDS3(dsfas, "CyID", DROB("CyID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "Narration", DROB("Narration"), 0, RwCnt)
                FnAssignToDS3(dsfas, "InitFrom", DROB("InitFrom"), 0, RwCnt)
            End With


            'Credit Entry for OB Charges GL to IGST GL for Ldgr

            RwCnt = dsfas.Tables(0).Rows.Count
            ' RwCnt was recounted just above, so this second row's index follows the first.
            DRNew = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(DRNew)
            NewColumns = dsfas.Tables("TransactionDetails").Columns
            DROB = dsOBChrg.Tables(2).Rows(1)
            With NewColumns

                FnAssignToDS3(dsfas, "OprtngBrID", DROB("BrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchType", DROB("VchType"), 0, RwCnt)
                FnAssignToDS3(dsfas, "VchNo", DROB("VchNo"), 0, RwCnt)
                FnAssignToDS3(dsfas, "PrdID", DROB("PrdID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", DROB("GLHeadID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctID", DROB("AcctID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", DROB("AcctBrID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, RwCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, RwCnt)
                FnAssignToDS3(dsfas, "TxnType", DROB("TxnType"), 0, RwCnt)

                If DROB("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, RwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, RwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, RwCnt)

                End If

                FnAssignToDS3(dsfas, "CyID", DROB("CyID"), 0, RwCnt)
                FnAssignToDS3(dsfas, "Narration", DROB("Narration"), 0, RwCnt)
                FnAssignToDS3(dsfas, "InitFrom", DROB("InitFrom"), 0, RwCnt)
            End With

            FnFormOBRecpt = True

        Catch Ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOBRecpt = False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Asks objBnkSys for a transaction ID for the operating branch and business date, keeping each
    ''' reply in the shared StrRet array. The set call is made only when the get reply has "-1" in
    ''' slot 0, and it is passed slot 1. strTxnID is written only when the set reply also has "-1"
    ''' in slot 0; otherwise it keeps the caller's value. No value is returned, so the result is
    ''' Nothing.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String) As Object
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then strTxnID = StrRet(1)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for the key, purpose and branch from objSeqGen, converts the XML reply
    ''' with objthedll.FnXMLToDS, then sends that value back through SetNextValue. Example: the get
    ''' yields "15"; if the set reply has Changed "1" and Value "16", "16" is returned, and with
    ''' Changed "0", "15" is returned. If the get reply has no table or no row, nothing is set and
    ''' Nothing is returned.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
        Dim dsGetVal As DataSet
        Dim dsSetVal As DataSet
        Try
            dsGetVal = New DataSet
            dsSetVal = New DataSet
            Dim strValue As String
            With objSeqGen
                dsGetVal = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsGetVal.Tables.Count > 0 Then
                    If dsGetVal.Tables(0).Rows.Count > 0 Then
                        strValue = dsGetVal.Tables(0).Rows(0)("Value")
                        dsSetVal = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                        ' The set reply is indexed without checks, so an empty reply throws and is
                        ' rethrown to the caller.
                        If dsSetVal.Tables(0).Rows(0)("Changed") <> "0" Then strValue = dsSetVal.Tables(0).Rows(0)("Value")
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the table at index TableRow and writes ItmVal into
    ''' that table's row 0. The column is added on every call, so a repeated name throws
    ''' DuplicateNameException. Row 0 must already exist, and errors are rethrown.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer) As Object
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString()
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one value as text into a given row of the table at index TableRow; every builder here
    ''' passes 0. Values arrive through the String parameter, so a DBNull field fails conversion at
    ''' the call site and lands in the caller's Catch.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer) As Object
        Try
            ' The column is created only for row 0, so the first row defines the schema and later
            ' rows assume every column exists. A name first used on a later row throws.
            If RowNo = 0 Then DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString()
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Appends InstrNo to the comma-separated StrInstrNo list and clears blnTxnFlag on every call.
    ''' Example: "" becomes "A1", then "A1,B2". A repeated number is appended again.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        If StrInstrNo = "" Then
            StrInstrNo += InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        blnTxnFlag = False
    End Sub
End Class
End Namespace
