' Builds the journal lines of a TransactionDetails table inside a caller's DataSet from ledger,
' commission and OB data held in the class's datasets, and also holds helpers for transaction IDs,
' sequence numbers and failure tracking. FnGetFASXml creates the table and writes one line per
' DetailLdgr row. The pre-close, opposite, commission and OB builders only append lines, so they
' need that table to exist already. Every field goes through FnAssignToDS3, which adds string
' columns only while filling row 0, so the first line written fixes the table's columns. Each
' builder returns False on any exception, after ProcFailedInstrNo has recorded InstrNo and cleared
' blnTxnFlag.
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP

#Region " Variables"


#End Region

#Region " General Functions"
    ''' <summary>
    ''' Writes one journal line per DetailLdgr row of dsxml into a new TransactionDetails table.
    ''' Header fields come from HeaderLdgr row 0, and the side, GL head and amount come from each
    ''' detail row. Returns True on success. Returns False, after recording the instruction as
    ''' failed, if anything throws, including when dsfas already holds a TransactionDetails table.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim LastDetRowNo As Integer
            Dim CurDetRow As Integer
            Dim DRow As DataRow
            Dim dcCon As DataColumnCollection
            Dim CurTotRow As Integer
            ' A negative dblPreClose drops the last detail row from the loop. For example, with 3
            ' detail rows and dblPreClose = -5, LastDetRowNo = 1, so only rows 0 and 1 are
            ' written. Otherwise LastDetRowNo = 2. If DetailLdgr is empty and dblPreClose >= 0,
            ' the bound is -1, the loop never runs and the table is never created.
            If dblPreClose < 0 Then LastDetRowNo = dsxml.Tables("DetailLdgr").Rows.Count - 2 Else LastDetRowNo = dsxml.Tables("DetailLdgr").Rows.Count - 1
            For CurDetRow = 0 To LastDetRowNo
                ' The table is created only on the first pass, so dsfas must not already contain a
                ' table of this name.
                If CurDetRow = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If

                ' The row count before the add is the new row's index. On the first line it is 0,
                ' which makes FnAssignToDS3 create each column as it writes it.
                CurTotRow = dsfas.Tables("TransactionDetails").Rows.Count
                DRow = dsfas.Tables("TransactionDetails").NewRow
                ' The empty row is added before its fields are set, so an exception partway
                ' through leaves a partly filled row in the table.
                dsfas.Tables("TransactionDetails").Rows.Add(DRow)
                dcCon = dsfas.Tables("TransactionDetails").Columns

                With dcCon
                    ' FnAssignToDS3 addresses table index 0, so these writes land in
                    ' TransactionDetails only while it is the first table in dsfas.
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, CurTotRow)
                    ' The GL head for each line is the detail row's OptnID, while account, branch,
                    ' product and currency repeat from the single header row.
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("OptnID"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("TxnType"), 0, CurTotRow)
                    ' TxnType "D" puts Amount in DrAmt with CrAmt "0". Any other value, not only
                    ' "C", puts Amount in CrAmt with DrAmt "0".
                    If dsxml.Tables("DetailLdgr").Rows(CurDetRow)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("Amount"), 0, CurTotRow)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("Amount"), 0, CurTotRow)
                    End If

                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "Narration", "", 0, CurTotRow)

                    ' Only the last DetailLdgr row is marked "INT", and only when a commission
                    ' charge is positive. When dblPreClose < 0, that row is excluded by the loop
                    ' bound. For example, with 3 rows and dblPreClose = -5, the loop stops at
                    ' index 1 and never reaches index 2, so every line keeps the header's Ldgr.
                    If dblCommChrg > 0 And CurDetRow = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, CurTotRow)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, CurTotRow)
                    End If


                End With
                CurTotRow += 1
            Next

            Return True
        Catch ex As Exception
            ' Failure is reported through the return value and the shared failure list instead of
            ' being rethrown.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one line for the last DetailLdgr row, the same row FnGetFASXml leaves out when
    ''' dblPreClose is negative. The line keeps that row's GL head and side, but its amount is
    ''' dblPreClose instead of the row's Amount. Needs TransactionDetails to exist already.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim CurDetRow As Integer
            Dim DRow As DataRow
            Dim dcCon As DataColumnCollection
            Dim CurTotRow As Integer
            CurTotRow = dsfas.Tables("TransactionDetails").Rows.Count
            ' Always reads the last detail row, whatever its position in the loop above.
            CurDetRow = dsxml.Tables("DetailLdgr").Rows.Count - 1
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns
            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("OptnID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(CurDetRow)("TxnType"), 0, CurTotRow)
                If dsxml.Tables("DetailLdgr").Rows(CurDetRow)("TxnType") = "D" Then
                    ' dblPreClose is written exactly as held, sign included, because ItmVal is a
                    ' String parameter and the value is converted on the call.
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "Narration", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, CurTotRow)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one line from row 0 of dsOppxml's HeaderLdgr and DetailLdgr, using the same field
    ''' layout and D-or-other side rule as the dsxml lines. Returns False after recording the
    ''' failure if the table or those rows are missing.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim DRow As DataRow
            Dim dcCon As DataColumnCollection
            Dim CurTotRow As Integer
            CurTotRow = dsfas.Tables("TransactionDetails").Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns

            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, CurTotRow)

                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)

                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, CurTotRow)
                ' Narration is written as a single space here, while the other dsxml-based lines
                ' use an empty string.
                FnAssignToDS3(dsfas, "Narration", " ", 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, CurTotRow)


            End With


            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends two commission lines taken from rows 0 and 1 of dsComm's third table. Branch,
    ''' voucher, GL head, account, narration and origin are copied from those rows, while the amount
    ''' is always dblCommChrg and the value date is strInputDate.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim CurTotRow As Integer
            Dim DRow As DataRow
            Dim dcCon As DataColumnCollection
            ' The index is taken from table 0, not from TransactionDetails by name, so the two
            ' must be the same table for the writes to hit the new row.
            CurTotRow = dsfas.Tables(0).Rows.Count
            Dim CommRow As DataRow
            ' dsComm.Tables(2) must have at least two rows, or the second lookup throws and the
            ' method returns False.
            CommRow = dsComm.Tables(2).Rows(0)

            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns

            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", CommRow("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", CommRow("VchType"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", CommRow("VchNo"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", CommRow("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", CommRow("GLHeadID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", CommRow("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", CommRow("AcctBrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", CommRow("TxnType"), 0, CurTotRow)
                ' The side test here is on "C": a credit row takes dblCommChrg in CrAmt, and any
                ' other TxnType debits it.
                If CommRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, CurTotRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", CommRow("CyID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "Narration", CommRow("Narration"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", CommRow("InitFrom"), 0, CurTotRow)

            End With

            ' The index is recomputed after the first add, so the second line lands one row below
            ' the first.
            CurTotRow = dsfas.Tables(0).Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns

            CommRow = dsComm.Tables(2).Rows(1)
            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", CommRow("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", CommRow("VchType"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", CommRow("VchNo"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", CommRow("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", CommRow("GLHeadID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", CommRow("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", CommRow("AcctBrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", CommRow("TxnType"), 0, CurTotRow)
                If CommRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, CurTotRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", CommRow("CyID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "Narration", CommRow("Narration"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", CommRow("InitFrom"), 0, CurTotRow)

            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends two other-bank charge lines from rows 0 and 1 of dsOBChrg's third table. It mirrors
    ''' FnFormCommRecpt but uses dblOBChrg as the amount on the side chosen by each row's TxnType.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim CurTotRow As Integer
            Dim DRow As DataRow
            Dim dcCon As DataColumnCollection
            CurTotRow = dsfas.Tables(0).Rows.Count

            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns
            Dim OBRow As DataRow
            ' dsOBChrg.Tables(2) needs at least two rows. Row 1 is read later for the second line.
            OBRow = dsOBChrg.Tables(2).Rows(0)
            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", OBRow("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", OBRow("VchType"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", OBRow("VchNo"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", OBRow("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", OBRow("GLHeadID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", OBRow("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", OBRow("AcctBrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", OBRow("TxnType"), 0, CurTotRow)
                If OBRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, CurTotRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", OBRow("CyID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "Narration", OBRow("Narration"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", OBRow("InitFrom"), 0, CurTotRow)

            End With

            CurTotRow = dsfas.Tables(0).Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            dcCon = dsfas.Tables("TransactionDetails").Columns
            OBRow = dsOBChrg.Tables(2).Rows(1)
            With dcCon
                FnAssignToDS3(dsfas, "OprtngBrID", OBRow("BrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchType", OBRow("VchType"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "VchNo", OBRow("VchNo"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "PrdID", OBRow("PrdID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "GLHeadID", OBRow("GLHeadID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctID", OBRow("AcctID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "AcctBrID", OBRow("AcctBrID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, CurTotRow)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, CurTotRow)
                FnAssignToDS3(dsfas, "TxnType", OBRow("TxnType"), 0, CurTotRow)
                If OBRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, CurTotRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, CurTotRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, CurTotRow)
                End If
                FnAssignToDS3(dsfas, "CyID", OBRow("CyID"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "Narration", OBRow("Narration"), 0, CurTotRow)
                FnAssignToDS3(dsfas, "InitFrom", OBRow("InitFrom"), 0, CurTotRow)

            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets a transaction ID through objBnkSys and, when that step reports "-1", registers it with
    ''' FuncSetTxnID. strTxnID is set to the returned element 1 only when both calls report "-1" in
    ''' element 0. Otherwise the caller's variable is left untouched. Exceptions are rethrown, and
    ''' no value is returned.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try

            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)

            ' StrRet(1) from the get call is passed on to the set call, and StrRet is then
            ' replaced by the set call's result.
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            Else
                ' Any status other than "-1" from the get call ends the function without calling
                ' the set step.
                Exit Function
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next sequence value from objSeqGen, then writes it back through SetNextValue. The
    ''' result of that write may replace the value, so the string returned is whatever the sequence
    ''' generator last confirmed.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim dsNum As New DataSet
            Dim DsGetVal As New DataSet
            Dim strAutoVal As String

            With objSeqGen
                ' GetNextValue returns XML, which is turned into a DataSet so the value can be
                ' read as column "Value" of the first row.
                dsNum = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsNum.Tables().Count > 0 Then
                    If dsNum.Tables(0).Rows.Count > 0 Then
                        strAutoVal = dsNum.Tables(0).Rows(0)("Value")
                        ' The value just read is sent back, and the reply is parsed the same way.
                        ' This code expects it to carry "Changed" and "Value" columns.
                        DsGetVal = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strAutoVal, strPurpose, "", strBrID), "")
                        ' A "Changed" flag other than "0" means the generator substituted a
                        ' different value. For example, if 15 was read and the reply carries
                        ' Changed "1" and Value 16, then 16 is returned.
                        If DsGetVal.Tables(0).Rows(0)("Changed") <> "0" Then
                            strAutoVal = DsGetVal.Tables(0).Rows(0)("Value")
                        End If
                        ' If the first reply has no table or no rows, execution falls past this
                        ' point and the function returns Nothing.
                        Return strAutoVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the table at index TableRow and sets it in row 0. It
    ''' throws if the column already exists or the table has no row.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one string field of one row and adds that column only when RowNo is 0. Row 0 therefore
    ''' defines the schema, and later rows rely on the column already being there. Writing row 0
    ''' twice with the same name, or writing a row above 0 before row 0 has that column, throws to
    ''' the caller.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            ' Values arrive already converted to String by the parameter type, so amounts such as
            ' dblCommChrg are stored as text.
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Records an instruction number as failed by appending it to the comma-separated StrInstrNo
    ''' list and clearing blnTxnFlag. Repeated calls accumulate numbers and do not reset the list.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        ' For example, failures for "101" and then "102" give "101" and then "101,102". No comma
        ' is placed before the first entry.
        If (StrInstrNo = "") Then
            StrInstrNo = StrInstrNo + InstrNo
        Else
            StrInstrNo = StrInstrNo + "," + InstrNo
        End If
        ' Any single failure clears the shared flag, and nothing here sets it back to True.
        blnTxnFlag = False
    End Sub

#End Region

End Class
End Namespace
