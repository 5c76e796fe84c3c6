' Builds ledger posting rows in a "TransactionDetails" table inside a caller-supplied DataSet, one
' row per debit or credit leg. The rows come from class-level sources: the ledger detail in dsxml,
' the opposite-side entry in dsOppxml, and the charge rows in dsComm and dsOBChrg, with amounts
' from dblPreClose, dblCommChrg and dblOBChrg. Every builder appends a blank row and then fills it
' field by field through FnAssignToDS3, which creates the string columns only while row 0 is being
' filled. FnGetFASXml is the only builder that adds the table, so it must run first on a given
' DataSet before any of the others. On any exception a builder records InstrNo through
' ProcFailedInstrNo, which clears blnTxnFlag, and returns False instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports WELNONO.BSFramework.Strman
Imports WELNONO.BSFramework.FRW_TTSeqCreator
Imports WELNONO.DB_WELNONO
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRS_CM
Imports WELNONO.BL_WELNONO
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

#Region " Declarations "

#End Region

#Region " Forming Fas XML"

    ''' <summary>
    ''' Adds the TransactionDetails table and writes one row per DetailLdgr row of dsxml. The
    ''' branch, product, account and currency come from HeaderLdgr row 0, while the GL head,
    ''' direction and amount come from the detail row.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim dtrfastran As DataRow
        Dim dcolfastranColumn As DataColumnCollection
        Dim intchargeCnt As Integer
        Dim iRowNo As Integer
        Dim i As Integer
        Try
            ' A negative dblPreClose stops the loop one row early, so the last detail row is not
            ' posted here. With 3 detail rows, i runs 0..1 when dblPreClose < 0 and 0..2
            ' otherwise. With an empty DetailLdgr the bound is -1 or -2, the loop never runs, no
            ' table is added and True is still returned.
            If dblPreClose < 0 Then
                intchargeCnt = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                intchargeCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For i = 0 To intchargeCnt
                ' The table is added without a schema. Its columns appear as FnAssignToDS3 writes
                ' the first row.
                If i = 0 Then dsfas.Tables.Add("TransactionDetails")

                ' The row count before the add is the index the new row will get. It is read again
                ' on each pass, so the increment at the bottom of the loop has no effect on the
                ' next row.
                iRowNo = dsfas.Tables("TransactionDetails").Rows.Count

                dtrfastran = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
                dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns
                With dcolfastranColumn
                    ' FnAssignToDS3 always writes to dsfas.Tables(0), so TransactionDetails must
                    ' be the first table in dsfas.
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, iRowNo)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, iRowNo)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i)("OptnID"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, iRowNo)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, iRowNo)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i)("TxnType"), 0, iRowNo)
                    ' Only "D" puts the amount in DrAmt. Any other TxnType value is treated as a
                    ' credit, and the unused side is set to "0".
                    If dsxml.Tables("DetailLdgr").Rows(i)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, iRowNo)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, iRowNo)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, iRowNo)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, iRowNo)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "Narration", "", 0, iRowNo)
                    ' This only matches the last detail row. When dblPreClose < 0 that row is
                    ' outside the loop, so "INT" is never written.
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, iRowNo)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, iRowNo)
                    End If
                End With
                iRowNo = iRowNo + 1
            Next
            Return True
        Catch ex As Exception
            ' The error is not rethrown. The instrument is added to the failed list and the caller
            ' sees False.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends a single row built from the last DetailLdgr row but posts dblPreClose in place of
    ''' that row's Amount. It relies on FnGetFASXml having already added TransactionDetails; if that
    ''' table is missing, the name lookup returns Nothing and the resulting exception is turned into
    ''' a False result.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim dtrfastran As DataRow
        Dim dcolfastranColumn As DataColumnCollection
        Dim intchargeCnt As Integer
        Dim iRowNo As Integer
        Try
            ' If the table exists but has no rows, this is 0, so FnAssignToDS3 adds the columns
            ' while filling this row.
            iRowNo = dsfas.Tables("TransactionDetails").Rows.Count
            intchargeCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1

            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns
            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, iRowNo)
                FnAssignToDS3(dsfas, "VchNo", "", 0, iRowNo)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, iRowNo)
                ' For 3 detail rows, intchargeCnt is 2. That is the row FnGetFASXml skips when
                ' dblPreClose < 0.
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intchargeCnt)("OptnID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, iRowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, iRowNo)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intchargeCnt)("TxnType"), 0, iRowNo)
                If dsxml.Tables("DetailLdgr").Rows(intchargeCnt)("TxnType") = "D" Then
                    ' The direction still follows the detail row's TxnType. Only the amount is
                    ' replaced.
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, iRowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, iRowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, iRowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, iRowNo)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, iRowNo)
                FnAssignToDS3(dsfas, "Narration", "", 0, iRowNo)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, iRowNo)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one row for the opposite-side entry, taking the header and detail values from row 0
    ''' of dsOppxml in place of dsxml.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean

        Dim dtrfastran As DataRow
        Dim dcolfastranColumn As DataColumnCollection
        Dim iRowNo As Integer
        Try
            iRowNo = dsfas.Tables("TransactionDetails").Rows.Count

            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns
            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, iRowNo)
                FnAssignToDS3(dsfas, "VchNo", "", 0, iRowNo)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, iRowNo)
                ' Only the first DetailLdgr row of dsOppxml is used. Any further rows there are
                ' ignored.
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, iRowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, iRowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, iRowNo)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, iRowNo)
                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, iRowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, iRowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, iRowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, iRowNo)
                End If

                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, iRowNo)
                FnAssignToDS3(dsfas, "Narration", " ", 0, iRowNo)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, iRowNo)

            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

#End Region


#Region " Commission Receivable Journal Form Entry "

    ''' <summary>
    ''' Appends two rows from the first two rows of dsComm.Tables(2), posting dblCommChrg as the
    ''' amount on both. Unlike the dsxml builders, the voucher type, voucher number, narration and
    ''' InitFrom are copied from the source row.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim dtrfastran, dtrComm As DataRow
        Dim dcolfastranColumn As DataColumnCollection
        Dim irowNo As Integer
        Try
            ' Table 0 is read for the index while rows are added to TransactionDetails by name, so
            ' both must refer to the same table.
            irowNo = dsfas.Tables(0).Rows.Count

            dtrComm = dsComm.Tables(2).Rows(0) 'Commission transaction first row
            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns
            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dtrComm("BrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchType", dtrComm("VchType"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchNo", dtrComm("VchNo"), 0, irowNo)
                FnAssignToDS3(dsfas, "PrdID", dtrComm("PrdID"), 0, irowNo)
                FnAssignToDS3(dsfas, "GLHeadID", dtrComm("GLHeadID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctID", dtrComm("AcctID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dtrComm("AcctBrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, irowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, irowNo)
                FnAssignToDS3(dsfas, "TxnType", dtrComm("TxnType"), 0, irowNo)
                ' Here the test is for "C": only "C" goes to CrAmt, and any other value is posted
                ' as a debit.
                If dtrComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, irowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, irowNo)
                End If
                FnAssignToDS3(dsfas, "CyID", dtrComm("CyID"), 0, irowNo)
                FnAssignToDS3(dsfas, "Narration", dtrComm("Narration"), 0, irowNo)
                FnAssignToDS3(dsfas, "InitFrom", dtrComm("InitFrom"), 0, irowNo)
            End With

            ' Re-reading the count after the first add makes this index one higher, so the second
            ' row gets its own fields.
            irowNo = dsfas.Tables(0).Rows.Count
            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns
            ' dsComm.Tables(2) must contain at least two rows. With fewer, this throws, the first
            ' leg is left in dsfas, and the method returns False.
            dtrComm = dsComm.Tables(2).Rows(1) 'Commission transaction second row

            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dtrComm("BrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchType", dtrComm("VchType"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchNo", dtrComm("VchNo"), 0, irowNo)
                FnAssignToDS3(dsfas, "PrdID", dtrComm("PrdID"), 0, irowNo)
                FnAssignToDS3(dsfas, "GLHeadID", dtrComm("GLHeadID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctID", dtrComm("AcctID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dtrComm("AcctBrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, irowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, irowNo)
                FnAssignToDS3(dsfas, "TxnType", dtrComm("TxnType"), 0, irowNo)
                If dtrComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, irowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, irowNo)
                End If
                FnAssignToDS3(dsfas, "CyID", dtrComm("CyID"), 0, irowNo)
                FnAssignToDS3(dsfas, "Narration", dtrComm("Narration"), 0, irowNo)
                FnAssignToDS3(dsfas, "InitFrom", dtrComm("InitFrom"), 0, irowNo)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
#End Region

#Region " Processing Outstation Bills Charges Form Entry "

    ''' <summary>
    ''' Mirrors FnFormCommRecpt for the outstation bills charge: two rows from dsOBChrg.Tables(2),
    ''' each posting dblOBChrg.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim dtrfastran, dtrComm As DataRow
        Dim dcolfastranColumn As DataColumnCollection
        Dim irowNo As Integer
        Try
            irowNo = dsfas.Tables(0).Rows.Count
            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns

            ' The source row is read after the blank row is added. The row index was captured
            ' before the add, so it still points to the new row.
            dtrComm = dsOBChrg.Tables(2).Rows(0) 'Outstation Bills transaction first row

            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dtrComm("BrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchType", dtrComm("VchType"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchNo", dtrComm("VchNo"), 0, irowNo)
                FnAssignToDS3(dsfas, "PrdID", dtrComm("PrdID"), 0, irowNo)
                FnAssignToDS3(dsfas, "GLHeadID", dtrComm("GLHeadID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctID", dtrComm("AcctID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dtrComm("AcctBrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, irowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, irowNo)
                FnAssignToDS3(dsfas, "TxnType", dtrComm("TxnType"), 0, irowNo)
                If dtrComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, irowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, irowNo)
                End If
                FnAssignToDS3(dsfas, "CyID", dtrComm("CyID"), 0, irowNo)
                FnAssignToDS3(dsfas, "Narration", dtrComm("Narration"), 0, irowNo)
                FnAssignToDS3(dsfas, "InitFrom", dtrComm("InitFrom"), 0, irowNo)
            End With

            ' The count now includes the first leg, so this is the index of the second leg.
            irowNo = dsfas.Tables(0).Rows.Count
            dtrfastran = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtrfastran)
            dcolfastranColumn = dsfas.Tables("TransactionDetails").Columns

            dtrComm = dsOBChrg.Tables(2).Rows(1) 'Outstation Bills transaction second row

            With dcolfastranColumn
                FnAssignToDS3(dsfas, "OprtngBrID", dtrComm("BrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchType", dtrComm("VchType"), 0, irowNo)
                FnAssignToDS3(dsfas, "VchNo", dtrComm("VchNo"), 0, irowNo)
                FnAssignToDS3(dsfas, "PrdID", dtrComm("PrdID"), 0, irowNo)
                FnAssignToDS3(dsfas, "GLHeadID", dtrComm("GLHeadID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctID", dtrComm("AcctID"), 0, irowNo)
                FnAssignToDS3(dsfas, "AcctBrID", dtrComm("AcctBrID"), 0, irowNo)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, irowNo)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, irowNo)
                FnAssignToDS3(dsfas, "TxnType", dtrComm("TxnType"), 0, irowNo)
                If dtrComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, irowNo)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, irowNo)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, irowNo)
                End If
                FnAssignToDS3(dsfas, "CyID", dtrComm("CyID"), 0, irowNo)
                FnAssignToDS3(dsfas, "Narration", dtrComm("Narration"), 0, irowNo)
                FnAssignToDS3(dsfas, "InitFrom", dtrComm("InitFrom"), 0, irowNo)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
#End Region

#Region " Function to Retrieve Txn Id:: Copied from the Acquire Component "

    ''' <summary>
    ''' Fills strTxnID through ByRef. It is assigned only when both calls return "-1" in StrRet(0);
    ''' in every other case the caller's value is left unchanged. The function has no return type
    ''' and sets no return value.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            'REtrieve Transaction ID for the Instrument
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            ' When the lookup returns "-1", its second element is passed on to FuncSetTxnID.
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                ' StrRet is overwritten by the set call, so strTxnID comes from FuncSetTxnID's
                ' result and not from the lookup.
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1) 'Transaction ID
                End If
            End If
        Catch Excp As Exception
            Throw
        End Try
    End Function

#End Region

#Region " Sequence Number Generator "

    ''' <summary>
    ''' Reads the next sequence value for the unique ID, purpose and branch, writes it back through
    ''' SetNextValue, and returns the resulting value as a String. When the get result has no table
    ''' or no row, no value is assigned and the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqGet As New DataSet
        Dim dsSeqSet As New DataSet
        Try
            Dim lstrAutoNum As String

            ' GetNextValue returns XML. FnXMLToDS turns it into a DataSet so the "Value" column
            ' can be read.
            dsSeqGet = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsSeqGet.Tables.Count > 0 Then
                If dsSeqGet.Tables(0).Rows.Count > 0 Then
                    lstrAutoNum = dsSeqGet.Tables(0).Rows(0)("Value")
                    dsSeqSet = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, lstrAutoNum, strPurpose, "", strBrID), "")

                    ' A "Changed" value other than "0" replaces the number with the one returned
                    ' by SetNextValue. Otherwise the value from GetNextValue is returned as it is.
                    If dsSeqSet.Tables(0).Rows(0)("Changed") <> "0" Then
                        'SUCCESSFULL
                        lstrAutoNum = dsSeqSet.Tables(0).Rows(0)("Value")
                    End If
                    ' This assumes dsSeqSet has a table with a row. If it does not, the exception
                    ' propagates to the caller.
                    Return lstrAutoNum
                End If
            End If

        Catch Excp As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region " DataSet Assignment Component "
    ''' <summary>
    ''' Sets a single value in row 0 of the given table, adding a string column for it on every
    ''' call. Calling it twice with the same name makes Columns.Add fail, and that error is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            ' Every value is stored as text, including amounts.
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes one string value into the given row of the given table. The target row must already
    ''' exist.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            ' Columns are created only while filling row 0, so the first row written fixes the
            ' schema. Writing to a column name that row 0 never used fails on any later row.
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' Values reach this point already converted to String by the parameter type. That is
            ' why numeric amounts such as dblCommChrg end up stored as text.
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Adds an instrument number to the comma-separated StrInstrNo list and marks the whole run as
    ''' failed. The parameter hides the InstrNo field of the same name.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        ' The first entry is added without a leading comma. Starting from "", adding "101" and
        ' then "102" gives "101,102". Duplicates are not filtered.
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        ' Any single failure clears blnTxnFlag, and nothing in this file sets it back to True.
        blnTxnFlag = False
    End Sub

End Class
End Namespace
