' Plain stand-in for the bank's charge engine: a product charge's amount is worked out from its
' definition in SAM_tPrdChrg ("LEDGER POSTING" section of Schema.sql).
Imports TTDataAccess.FRW.TTDataAccess

Public Class clsDmdChrgCalc
    ''' <summary>
    ''' Amount of product charge strPrdChrgID of product strPrdID. CalcType "F" takes ChrgRate as
    ''' the amount, "P" takes ChrgRate percent of dblAmt, "T" takes ChrgRate percent a year of
    ''' dblAmt over the period (years + months / 12 + days / calc days). MinAmt and MaxAmt bound
    ''' it when above zero. Returns one row: PrdChrgID, ChrgAmt, OptnTypeID, OptnType, GLHeadID,
    ''' GLHeadName; no row when the charge is not defined for the product.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strPrdChrgID As String, Optional ByVal dblAmt As Double = 0, Optional ByVal intYrs As Integer = 0, Optional ByVal intMnths As Integer = 0, Optional ByVal intDays As Integer = 0, Optional ByVal intCalcDays As Integer = 365) As DataSet
        Try
            Dim dsDef As DataSet = DAComCon.FnGetDS(strUnqID,
                "SELECT PrdChrgID, OptnTypeID, OptnType, GLHeadID, GLHeadName, CalcType, ChrgRate, MinAmt, MaxAmt " &
                "FROM SAM_tPrdChrg WHERE PrdID = @p0 AND PrdChrgID = @p1", strPrdID, strPrdChrgID)
            Dim dsOut As New DataSet
            Dim dt As DataTable = dsOut.Tables.Add("Table")
            For Each col As String In New String() {"PrdChrgID", "ChrgAmt", "OptnTypeID", "OptnType", "GLHeadID", "GLHeadName"}
                dt.Columns.Add(col, GetType(String))
            Next
            If dsDef.Tables(0).Rows.Count = 0 Then Return dsOut

            Dim drDef As DataRow = dsDef.Tables(0).Rows(0)
            Dim dblRate As Double = FnNum(drDef("ChrgRate"))
            Dim dblChrg As Double
            Select Case CStr(drDef("CalcType"))
                Case "P"
                    dblChrg = dblAmt * dblRate / 100
                Case "T"
                    If intCalcDays <= 0 Then intCalcDays = 365
                    dblChrg = dblAmt * dblRate / 100 * (intYrs + intMnths / 12 + intDays / intCalcDays)
                Case Else
                    dblChrg = dblRate
            End Select
            If FnNum(drDef("MinAmt")) > 0 And dblChrg < FnNum(drDef("MinAmt")) Then dblChrg = FnNum(drDef("MinAmt"))
            If FnNum(drDef("MaxAmt")) > 0 And dblChrg > FnNum(drDef("MaxAmt")) Then dblChrg = FnNum(drDef("MaxAmt"))
            dblChrg = Math.Round(dblChrg, 2)

            dt.Rows.Add(drDef("PrdChrgID"), CStr(dblChrg), drDef("OptnTypeID"), drDef("OptnType"), drDef("GLHeadID"), drDef("GLHeadName"))
            Return dsOut
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnNum(ByVal objVal As Object) As Double
        If IsDBNull(objVal) OrElse CStr(objVal) = "" Then Return 0
        Return CDbl(objVal)
    End Function
End Class
