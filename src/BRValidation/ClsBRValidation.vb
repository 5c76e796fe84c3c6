Imports System.Text.RegularExpressions
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BRValidation
    ''' <summary>
    ''' Business rules of a menu and operation, kept as data in SAM_tBRRule. Each rule names a
    ''' table and column of the screen XML, an operator (REQ, =, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;=) and a value,
    ''' either literal or "@Column" for another column of the same row; every row of that table
    ''' must hold it, else the rule's message is returned with the column and the value as its
    ''' parameters.
    ''' </summary>
    Public Class ClsBRValidation
        Private objStr As New StrManip
        Private objMsg As New clsXMLMessage

        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strUnqID As String, ByVal strLang As String, Optional ByVal AllowOverride As Boolean = False, Optional ByVal strSchema As String = "", Optional ByVal strDtTime As String = "", Optional ByVal strUsrID As String = "", Optional ByVal strLayer As String = "", Optional ByVal strBrID As String = "") As String()
            Dim strErrMsg As String = "<ERRMSG></ERRMSG>"
            Dim blnOk As Boolean = True
            Dim dsRule As DataSet = DAComCon.FnGetDS(strUnqID, "SELECT TblName, ColName, Operator, RuleValue, MsgCode FROM SAM_tBRRule WHERE MnuId = @p0 AND Oprtn = @p1 ORDER BY RuleNo", strMnuID, strOprtn)
            For Each drRule As DataRow In dsRule.Tables(0).Rows
                For Each dicRow As Dictionary(Of String, String) In FnRows(strXML, drRule("TblName"))
                    Dim strVal As String = Nothing
                    dicRow.TryGetValue(drRule("ColName"), strVal)
                    Dim strOther As String = If(drRule("RuleValue") Is DBNull.Value, "", drRule("RuleValue"))
                    If strOther.StartsWith("@") AndAlso Not dicRow.TryGetValue(strOther.Substring(1), strOther) Then strOther = ""
                    If Not FnHolds(If(strVal, ""), drRule("Operator"), strOther) Then
                        strErrMsg = objMsg.FuncAppendMessage(strErrMsg, drRule("MsgCode"), "Validation", objStr.FNReadResource(drRule("MsgCode"), strLang, "MSG"), drRule("ColName") & "|" & strOther)
                        blnOk = False
                        Exit For
                    End If
                Next
            Next
            Return New String() {If(blnOk, "-1", "0"), strErrMsg}
        End Function

        Private Shared Function FnHolds(ByVal strVal As String, ByVal strOperator As String, ByVal strOther As String) As Boolean
            If strOperator = "REQ" Then Return strVal.Trim() <> ""
            Dim intCmp As Integer
            Dim dblA, dblB As Double
            Dim dtA, dtB As Date
            If Double.TryParse(strVal, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblA) AndAlso Double.TryParse(strOther, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblB) Then
                intCmp = dblA.CompareTo(dblB)
            ElseIf Date.TryParse(strVal, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtA) AndAlso Date.TryParse(strOther, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtB) Then
                intCmp = dtA.CompareTo(dtB)
            Else
                intCmp = String.Compare(strVal, strOther, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case strOperator
                Case "=" : Return intCmp = 0
                Case "<>" : Return intCmp <> 0
                Case "<" : Return intCmp < 0
                Case "<=" : Return intCmp <= 0
                Case ">" : Return intCmp > 0
                Case ">=" : Return intCmp >= 0
            End Select
            Return False
        End Function

        ''' <summary>
        ''' The rows of a table in the XML, written either with attributes or with child elements.
        ''' The text is read as it is, since callers may hand XML whose nested grids were unescaped,
    ''' where the grid's attributes stay quoted with &amp;quot;.
        ''' </summary>
        Private Shared Function FnRows(ByVal strXML As String, ByVal strTable As String) As List(Of Dictionary(Of String, String))
            Dim lstRows As New List(Of Dictionary(Of String, String))
            Dim strTag As String = Regex.Escape(strTable)
            For Each mRow As Match In Regex.Matches(If(strXML, ""), "<" & strTag & "(?<attr>(\s+[\w.:-]+\s*=\s*(""[^""]*""|&quot;.*?&quot;))*)\s*(/>|>(?<body>.*?)</" & strTag & ">)", RegexOptions.Singleline)
                Dim dicRow As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each mAttr As Match In Regex.Matches(mRow.Groups("attr").Value, "([\w.:-]+)\s*=\s*(?:""([^""]*)""|&quot;(.*?)&quot;)")
                    dicRow(mAttr.Groups(1).Value) = Net.WebUtility.HtmlDecode(mAttr.Groups(2).Value & mAttr.Groups(3).Value)
                Next
                For Each mCol As Match In Regex.Matches(mRow.Groups("body").Value, "<([\w.:-]+)>([^<]*)</\1>")
                    If Not dicRow.ContainsKey(mCol.Groups(1).Value) Then dicRow(mCol.Groups(1).Value) = Net.WebUtility.HtmlDecode(mCol.Groups(2).Value)
                Next
                lstRows.Add(dicRow)
            Next
            Return lstRows
        End Function
    End Class
End Namespace
