' Builds the rows of a "TransactionDetails" journal table inside a caller's DataSet from ledger
' data kept in class fields (dsxml, dsOppxml, dsComm, dsOBChrg) and amounts (dblPreClose,
' dblCommChrg, dblOBChrg), and wraps transaction-ID and sequence-number lookups. Each row builder
' adds an empty row and then fills it column by column through FnAssignToDS3, which creates a
' column only when writing row 0. The first row ever written therefore defines the table's
' columns, and every write targets table index 0. FnGetFASXml creates the table, so it must run
' before the other builders, which only append to it. On error the builders record the current
' InstrNo through ProcFailedInstrNo, which clears blnTxnFlag, and return False, while the ID and
' sequence helpers rethrow.
Imports System.Data
Imports System.Math
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.DAL_LOANS
Namespace BRS_OM
Partial Public Class OM_BillsRecStat


    'Shared declaration

#Region "Functions Used by Process -- Move Later"

    ''' <summary>
    ''' Writes one journal row per DetailLdgr row of dsxml, taking branch, product, account and
    ''' currency from HeaderLdgr row 0, and GL head, side and amount from the detail row.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dataColumns As DataColumnCollection
            Dim datarowData As DataRow
            Dim ValueIndex As Integer
            Dim varind1 As Integer
            ' With a negative dblPreClose the last detail row is left out so FnGetPreCloseFASXml
            ' can supply it instead; for example, 3 detail rows give ValueIndex 1 (rows 0 and 1),
            ' otherwise 2 (all three). With no detail rows the loop never runs, the table is never
            ' created and True is still returned.
            If (dblPreClose < 0) Then
                ValueIndex = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                ValueIndex = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For varind1 = 0 To ValueIndex
                If (varind1 = 0) Then
                    ' The table is created only on the first pass, so calling this twice on the
                    ' same dsfas raises a duplicate-name error, which the catch turns into False.
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' Read before Rows.Add, so the count equals the index of the row about to be
                ' added, which is the row FnAssignToDS3 fills.
                Dim TableIndex As Integer = dsfas.Tables("TransactionDetails").Rows.Count
                datarowData = dsfas.Tables("TransactionDetails").NewRow()
                dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
                dataColumns = dsfas.Tables("TransactionDetails").Columns
                'Assign the column and values to the dataset and there by to the data row
                With dataColumns
                    ' On the first pass TableIndex is 0, so each of these calls also creates its
                    ' column; the order of these calls sets the column order of the table.
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, TableIndex)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, TableIndex)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(varind1).Item("OptnID"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(varind1).Item("TxnType"), 0, TableIndex)
                    ' Any TxnType other than "D" is treated as a credit, so the amount lands in
                    ' CrAmt.
                    If dsxml.Tables("DetailLdgr").Rows(varind1).Item("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(varind1).Item("Amount"), 0, TableIndex)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(varind1).Item("Amount"), 0, TableIndex)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TableIndex)

                    FnAssignToDS3(dsfas, "Narration", "", 0, TableIndex)
                    ' Only the last detail row is tagged "INT", and only when there is a
                    ' commission charge; e.g. 4 detail rows and dblCommChrg 25 tag row 3. When
                    ' dblPreClose is negative that row is skipped, so no row gets the tag.
                    If dblCommChrg > 0 And varind1 = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, TableIndex)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TableIndex)
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            ' The error is swallowed here: the instruction is recorded as failed and the caller
            ' sees only False.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one row that reuses the GL head and side of the last DetailLdgr row but posts
    ''' dblPreClose as the amount. TransactionDetails must already exist, or the lookup fails and
    ''' False is returned.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dataColumns As DataColumnCollection
            Dim datarowData As DataRow
            Dim TableIndex As Integer = dsfas.Tables("TransactionDetails").Rows.Count
            ' This is the same last row that FnGetFASXml skips when dblPreClose is negative.
            Dim varind1 As Integer = dsxml.Tables("DetailLdgr").Rows.Count - 1
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            'Assign the column and values to the dataset and there by to the data row
            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(varind1).Item("OptnID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(varind1).Item("TxnType"), 0, TableIndex)
                If dsxml.Tables("DetailLdgr").Rows(varind1).Item("TxnType") = "D" Then
                    ' dblPreClose is converted to a string by the ByVal String parameter of
                    ' FnAssignToDS3 and written with whatever sign it has.
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TableIndex)

                FnAssignToDS3(dsfas, "Narration", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TableIndex)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Appends a single row built from header row 0 and detail row 0 of dsOppxml. Further detail
    ''' rows there are not read.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dataColumns As DataColumnCollection
            Dim datarowData As DataRow
            Dim TableIndex As Integer = dsfas.Tables("TransactionDetails").Rows.Count
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            'Assign the column and values to the dataset and there by to the data row
            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, TableIndex)
                If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TableIndex)

                ' Narration is a single space here, whereas the other builders write an empty
                ' string.
                FnAssignToDS3(dsfas, "Narration", " ", 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TableIndex)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Appends two rows from rows 0 and 1 of dsComm.Tables(2), both carrying dblCommChrg as the
    ''' amount. dsComm therefore needs at least three tables and two rows in the third, or the call
    ''' returns False.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dataColumns As DataColumnCollection
            Dim datarowData, datarowDetails As DataRow
            ' The count comes from Tables(0), not from Tables("TransactionDetails"), so the index
            ' is right only while TransactionDetails is the first table in dsfas.
            Dim TableIndex As Integer = dsfas.Tables(0).Rows.Count
            datarowDetails = dsComm.Tables(2).Rows(0)
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", datarowDetails.Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", datarowDetails.Item("VchType"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", datarowDetails.Item("VchNo"), 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", datarowDetails.Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", datarowDetails.Item("GLHeadID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", datarowDetails.Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", datarowDetails.Item("AcctBrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", datarowDetails.Item("TxnType"), 0, TableIndex)
                ' The test here is on "C", so any other TxnType counts as a debit. For dblCommChrg
                ' 50 with rows "D" and "C", row 0 gets DrAmt 50, CrAmt 0 and row 1 gets DrAmt 0,
                ' CrAmt 50.
                If datarowDetails.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", datarowDetails.Item("CyID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "Narration", datarowDetails.Item("Narration"), 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", datarowDetails.Item("InitFrom"), 0, TableIndex)
            End With
            ' Recounted after the first Add so the second row gets the next index; reusing the old
            ' value would overwrite the first row.
            TableIndex = dsfas.Tables(0).Rows.Count
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            datarowDetails = dsComm.Tables(2).Rows(1)

            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", datarowDetails.Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", datarowDetails.Item("VchType"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", datarowDetails.Item("VchNo"), 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", datarowDetails.Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", datarowDetails.Item("GLHeadID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", datarowDetails.Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", datarowDetails.Item("AcctBrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", datarowDetails.Item("TxnType"), 0, TableIndex)
                If datarowDetails.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", datarowDetails.Item("CyID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "Narration", datarowDetails.Item("Narration"), 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", datarowDetails.Item("InitFrom"), 0, TableIndex)

            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same two-row pattern as FnFormCommRecpt, but it draws on rows 0 and 1 of dsOBChrg.Tables(2)
    ''' and posts dblOBChrg on the side given by each row's TxnType.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dataColumns As DataColumnCollection
            Dim datarowData, datarowDetails As DataRow
            Dim TableIndex As Integer = dsfas.Tables(0).Rows.Count
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            'Assign the column and values to the dataset and there by to the data row
            datarowDetails = dsOBChrg.Tables(2).Rows(0)
            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", datarowDetails.Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", datarowDetails.Item("VchType"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", datarowDetails.Item("VchNo"), 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", datarowDetails.Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", datarowDetails.Item("GLHeadID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", datarowDetails.Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", datarowDetails.Item("AcctBrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", datarowDetails.Item("TxnType"), 0, TableIndex)
                If datarowDetails.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", datarowDetails.Item("CyID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "Narration", datarowDetails.Item("Narration"), 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", datarowDetails.Item("InitFrom"), 0, TableIndex)
            End With
            ' Recounted so the second row is written to its own index rather than over the first.
            TableIndex = dsfas.Tables(0).Rows.Count
            datarowData = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(datarowData)
            dataColumns = dsfas.Tables("TransactionDetails").Columns
            datarowDetails = dsOBChrg.Tables(2).Rows(1)

            With dataColumns
                FnAssignToDS3(dsfas, "OprtngBrID", datarowDetails.Item("BrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchType", datarowDetails.Item("VchType"), 0, TableIndex)
                FnAssignToDS3(dsfas, "VchNo", datarowDetails.Item("VchNo"), 0, TableIndex)
                FnAssignToDS3(dsfas, "PrdID", datarowDetails.Item("PrdID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "GLHeadID", datarowDetails.Item("GLHeadID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctID", datarowDetails.Item("AcctID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "AcctBrID", datarowDetails.Item("AcctBrID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TableIndex)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, TableIndex)
                FnAssignToDS3(dsfas, "TxnType", datarowDetails.Item("TxnType"), 0, TableIndex)
                If datarowDetails.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, TableIndex)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, TableIndex)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TableIndex)
                End If
                FnAssignToDS3(dsfas, "CyID", datarowDetails.Item("CyID"), 0, TableIndex)
                FnAssignToDS3(dsfas, "Narration", datarowDetails.Item("Narration"), 0, TableIndex)
                FnAssignToDS3(dsfas, "InitFrom", datarowDetails.Item("InitFrom"), 0, TableIndex)

            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns no value; the result goes out through ByRef strTxnID. It is set only when both
    ''' FuncGetTxnID and the following FuncSetTxnID return "-1" in element 0, and otherwise keeps
    ''' the caller's value.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            ' Overwrites the shared StrRet field, so any earlier result held there is lost.
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                ' Element 1 of the get result is passed on to the set call, and element 1 of the
                ' set result becomes the transaction ID.
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks objSeqGen for the next value, then passes that same value to SetNextValue and returns
    ''' whichever value the second call reports.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strValue As String
            Dim dsInitSeq, dsSeqSet As New DataSet
            With objSeqGen
                ' Both sequence calls return XML that FnXMLToDS turns into a DataSet before
                ' reading.
                dsInitSeq = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsInitSeq.Tables.Count > 0 Then
                    If dsInitSeq.Tables(0).Rows.Count > 0 Then
                        strValue = dsInitSeq.Tables(0).Rows(0)("Value")
                        dsSeqSet = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                        ' If GetNextValue gives "17" and SetNextValue answers Changed "0", "17" is
                        ' returned. If it answers Changed "1" with Value "18", "18" is returned.
                        If dsSeqSet.Tables(0).Rows(0)("Changed") <> "0" Then
                            strValue = dsSeqSet.Tables(0).Rows(0)("Value")
                        End If
                        ' When the first result has no table or no row, control falls past this
                        ' Return and the function yields Nothing.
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
    ''' Adds a string column and sets it on row 0 of the given table. Adding a name that already
    ''' exists throws, so each name can be written only once per table, and the table must already
    ''' hold a row 0.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes ItmVal into row RowNo of table TableRow. Numeric arguments reach it as strings, and a
    ''' DBNull item fails the conversion to String and throws before the body runs.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            ' Columns are created only while filling row 0, so later rows must use names already
            ' added for row 0, and row 0 must set each name only once.
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            ' The target row must already exist; each builder adds its empty row before calling
            ' here.
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Records a failed instruction in the comma-separated StrInstrNo and marks the whole run as
    ''' failed through blnTxnFlag.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)

        ' Starting from "", calls with "A1" then "B2" give "A1" and then "A1,B2". A repeated
        ' number is appended again.
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        ' This is cleared on every failure and never set back to True here, so one failed builder
        ' leaves the flag False for the rest of the run.
        blnTxnFlag = False
    End Sub

#End Region

End Class
End Namespace
