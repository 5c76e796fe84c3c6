' Builds journal posting rows in the TransactionDetails table of a caller-supplied DataSet from
' ledger DataSets held in shared fields (dsxml, dsOppxml, dsComm, dsOBChrg). Helpers support this
' with sequence numbers, transaction IDs and column assignment. Each builder appends a blank row
' and then fills it field by field through FnAssignToDS3. That helper adds the string columns only
' while writing row 0, so whichever builder writes the first row fixes the schema that later
' builders rely on. Builders report failure by returning False after ProcFailedInstrNo records the
' instrument and clears blnTxnFlag, while the other helpers let exceptions propagate.
Imports BL_BRS.BL_BRS.BL_BRS
Imports DAL_BRS.DAL_BRS.DAL_BRS
Imports DAL_LOANS.DAL_LOANS.DAL_LOANS
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC


    ''' <summary>
    ''' Copies the DetailLdgr rows of dsxml into a new TransactionDetails table, one posting row per
    ''' detail row. Branch, product, account and currency come from the first HeaderLdgr row. The
    ''' table is created on the first pass, so it must not already exist in dsfas; if it does,
    ''' Tables.Add throws and the method returns False. Rows appended before a failure stay in the
    ''' table.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim conti, row As Integer
        Dim drFASltdetail As DataRow
        Dim datacols As DataColumnCollection
        Try
            ' A negative dblPreClose leaves out the last detail row. For example, with three
            ' detail rows conti is 1 and only rows 0 and 1 are copied; otherwise conti is 2 and
            ' all three are. With no detail rows the loop never runs, no table is created and True
            ' is returned.
            If dblPreClose < 0 Then
                conti = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                conti = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If
            For i As Integer = 0 To conti
                If i = 0 Then dsfas.Tables.Add("TransactionDetails")
                ' row is re-read from the count on every pass, so the row added next sits at index
                ' row. On the first pass it is 0, which makes FnAssignToDS3 add each column.
                row = dsfas.Tables("TransactionDetails").Rows.Count
                drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
                dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
                datacols = dsfas.Tables("TransactionDetails").Columns

                With datacols
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, row)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, row)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, row)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i).Item("OptnID"), 0, row)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, row)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType"), 0, row)
                    ' Only TxnType "D" puts the amount in DrAmt; any other value puts it in CrAmt
                    ' with DrAmt "0".
                    If dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, row)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, row)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, row)
                    FnAssignToDS3(dsfas, "Narration", "", 0, row)
                    ' When a commission charge is present, the last detail row is marked "INT"
                    ' instead of the header's Ldgr. Because the loop stops one row early when
                    ' dblPreClose is negative, this branch can only match when dblPreClose is zero
                    ' or more.
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, row)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, row)
                    End If
                End With
                row += 1
            Next
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one posting row that reuses the GL head and type of the last DetailLdgr row, the row
    ''' FnGetFASXml omits when dblPreClose is negative, but carries dblPreClose as the amount.
    ''' TransactionDetails must already exist; otherwise the lookup yields Nothing and the method
    ''' returns False. If the table is still empty, row is 0 and the columns are added here.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim row, conti As Integer
        Dim drFASltdetail As DataRow
        Dim datacols As DataColumnCollection
        Try
            row = dsfas.Tables("TransactionDetails").Rows.Count
            conti = dsxml.Tables("DetailLdgr").Rows.Count - 1
            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            datacols = dsfas.Tables("TransactionDetails").Columns

            With datacols
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, row)
                FnAssignToDS3(dsfas, "VchNo", "", 0, row)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(conti).Item("OptnID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(conti).Item("TxnType"), 0, row)
                If dsxml.Tables("DetailLdgr").Rows(conti).Item("TxnType") = "D" Then
                    ' dblPreClose is written as it stands, so a value such as -250 is stored as
                    ' the text "-250" in whichever column the type selects.
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, row)
                FnAssignToDS3(dsfas, "Narration", "", 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, row)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends one posting row built from dsOppxml alone. Header fields come from its first
    ''' HeaderLdgr row, and head, type and amount come from its first DetailLdgr row only; further
    ''' detail rows are ignored. TransactionDetails must already exist.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Dim row As Integer
        Dim drFASltdetail As DataRow
        Dim datacols As DataColumnCollection
        Try
            row = dsfas.Tables("TransactionDetails").Rows.Count
            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            datacols = dsfas.Tables("TransactionDetails").Columns
            With datacols
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, row)
                FnAssignToDS3(dsfas, "VchNo", "", 0, row)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, row)

                If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, row)
                ' Narration here is a single space, whereas the dsxml-based builders write an
                ' empty string.
                FnAssignToDS3(dsfas, "Narration", " ", 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, row)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends two posting rows, each carrying dblCommChrg. All other fields except the dates come
    ''' from rows 0 and 1 of the third table in dsComm. That table must have at least two rows;
    ''' otherwise the method returns False, possibly after the first row has been added.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim drFASltdetail, dr As DataRow
        Dim DaCols As DataColumnCollection
        Dim row As Integer
        Try
            ' The index is taken from Tables(0) while the row goes into TransactionDetails, and
            ' FnAssignToDS3 also writes to table 0. TransactionDetails must therefore be the first
            ' table in dsfas for the indexes to line up.
            row = dsfas.Tables(0).Rows.Count

            dr = dsComm.Tables(2).Rows(0)
            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            DaCols = dsfas.Tables("TransactionDetails").Columns
            With DaCols
                FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, row)
                FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, row)
                FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, row)
                ' This test is the reverse of the ledger builders: only "C" credits the charge,
                ' and any other TxnType debits it.
                If dr.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, row)
                FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, row)
            End With

            ' Recounting after the first leg puts the second leg at the next index; with 4
            ' existing rows, the legs land at 4 and 5.
            row = dsfas.Tables(0).Rows.Count

            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            DaCols = dsfas.Tables("TransactionDetails").Columns
            dr = dsComm.Tables(2).Rows(1)

            With DaCols
                FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, row)
                FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, row)
                FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, row)

                If dr.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, row)
                FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, row)

            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same two-leg pattern as FnFormCommRecpt, reading rows 0 and 1 of the third table
    ''' in dsOBChrg and posting dblOBChrg on both legs. It has the same need for TransactionDetails
    ''' to be table 0 of dsfas.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim drFASltdetail, dr As DataRow
        Dim DaCols As DataColumnCollection
        Dim row As Integer

        Try
            row = dsfas.Tables(0).Rows.Count
            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            DaCols = dsfas.Tables("TransactionDetails").Columns
            dr = dsOBChrg.Tables(2).Rows(0)

            With DaCols
                FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, row)
                FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, row)
                FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, row)
                ' "C" gives a credit of dblOBChrg; every other TxnType is treated as a debit.
                If dr.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, row)
                FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, row)
            End With

            row = dsfas.Tables(0).Rows.Count
            drFASltdetail = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drFASltdetail)
            DaCols = dsfas.Tables("TransactionDetails").Columns
            dr = dsOBChrg.Tables(2).Rows(1)

            With DaCols
                FnAssignToDS3(dsfas, "OprtngBrID", dr.Item("BrID"), 0, row)
                FnAssignToDS3(dsfas, "VchType", dr.Item("VchType"), 0, row)
                FnAssignToDS3(dsfas, "VchNo", dr.Item("VchNo"), 0, row)
                FnAssignToDS3(dsfas, "PrdID", dr.Item("PrdID"), 0, row)
                FnAssignToDS3(dsfas, "GLHeadID", dr.Item("GLHeadID"), 0, row)
                FnAssignToDS3(dsfas, "AcctID", dr.Item("AcctID"), 0, row)
                FnAssignToDS3(dsfas, "AcctBrID", dr.Item("AcctBrID"), 0, row)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, row)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, row)
                FnAssignToDS3(dsfas, "TxnType", dr.Item("TxnType"), 0, row)
                If dr.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, row)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, row)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, row)
                End If
                FnAssignToDS3(dsfas, "CyID", dr.Item("CyID"), 0, row)
                FnAssignToDS3(dsfas, "Narration", dr.Item("Narration"), 0, row)
                FnAssignToDS3(dsfas, "InitFrom", dr.Item("InitFrom"), 0, row)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a transaction ID for the unique ID and purpose at the operating branch and business
    ''' date, keeping each reply in the shared StrRet array. strTxnID is assigned only when both
    ''' FuncGetTxnID and FuncSetTxnID return "-1" as their first element, and it then takes the
    ''' second element of the set reply. On any other outcome it keeps the caller's value. No value
    ''' is returned, so callers get Nothing.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                ' The second element of the get reply feeds the set call, which is why the get
                ' result must be checked first.
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then strTxnID = StrRet(1)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the unique ID, purpose and branch from the XML reply, then
    ''' writes it back through SetNextValue. If the set reply's Changed flag is anything but "0",
    ''' the value in that reply replaces the one read; otherwise the read value is returned. With no
    ''' table or no row in the get reply, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim PrevVal As String
        Dim dsXMLCode, dsXML_RtStatus As DataSet


        Try
            dsXMLCode = New DataSet
            dsXML_RtStatus = New DataSet


            With objSeqGen
                dsXMLCode = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsXMLCode.Tables.Count > 0 Then
                    If dsXMLCode.Tables(0).Rows.Count > 0 Then
                        PrevVal = dsXMLCode.Tables(0).Rows(0).Item("Value")
                        dsXML_RtStatus = objthedll.FnXMLToDS(.SetNextValue(strUnqID, PrevVal, strPurpose, "", strBrID), "")
                        ' The set reply is assumed to have a first table and row; if it lacks
                        ' them, the exception propagates.
                        If dsXML_RtStatus.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            PrevVal = dsXML_RtStatus.Tables(0).Rows(0).Item("Value")
                        End If
                        Return PrevVal
                    End If
                End If
            End With

        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a string column ItmName to the table at index TableRow and writes ItmVal into its row
    ''' 0. Despite its name, TableRow is a table index. A second call with the same name throws a
    ''' duplicate-column exception, and row 0 must already exist.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one text value into row RowNo of table TableRow, adding the column only when RowNo is
    ''' 0. The first row written therefore fixes the columns: later rows may only use names added
    ''' then, and writing the same name to row 0 twice throws. Builders turn any exception from here
    ''' into a False result.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Appends the instrument number to the comma-separated StrInstrNo and clears blnTxnFlag.
    ''' Starting from an empty list, failures "A1" and then "B2" give "A1,B2".
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        blnTxnFlag = False
    End Sub
    ''' <summary>
    ''' Uses the same get-then-set sequence as FnSetAutoNum but ignores the set reply. It returns
    ''' the value read by GetNextValue, or Nothing when no row came back.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim PrevVal As String
        Dim dsXMLCode, dsXML_RtStatus As DataSet


        Try
            dsXMLCode = New DataSet
            dsXML_RtStatus = New DataSet


            With objSeqGen
                dsXMLCode = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")

                If dsXMLCode.Tables.Count > 0 Then
                    If dsXMLCode.Tables(0).Rows.Count > 0 Then
                        PrevVal = dsXMLCode.Tables(0).Rows(0).Item("Value")
                        dsXML_RtStatus = objthedll.FnXMLToDS(.SetNextValue(strunqid, PrevVal, strPurpose, "", strBrID), "")
                        Return PrevVal
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function

End Class

End Namespace
