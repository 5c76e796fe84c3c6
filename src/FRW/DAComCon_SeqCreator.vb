Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTSeqCreator
    ''' <summary>
    ''' Number sequences kept in SAM_tSequence by purpose and branch. A sequence used for the
    ''' first time starts at 1.
    ''' </summary>
    Public Class DAComCon_SeqCreator

        ''' <summary>
        ''' Reads the next value without advancing it: &lt;NewDataSet&gt;&lt;Table&gt;&lt;Value&gt;..
        ''' </summary>
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            DAComCon.FnExecute(strUnqID, "INSERT OR IGNORE INTO SAM_tSequence (Purpose, BrID, NextValue) VALUES (@p0, @p1, 1)", strPurpose, strBrID)
            Return DAComCon.FnGetDS(strUnqID, "SELECT NextValue AS Value FROM SAM_tSequence WHERE Purpose = @p0 AND BrID = @p1", strPurpose, strBrID).GetXml()
        End Function

        ''' <summary>
        ''' Takes strValue and advances the sequence past it. When the sequence has moved on since
        ''' strValue was read, the current value is taken instead and Changed is "1".
        ''' </summary>
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strValue As String, ByVal strPurpose As String, ByVal strFormat As String, ByVal strBrID As String) As String
            Dim strCurrent As String = GetValue(strUnqID, strPurpose, strBrID)
            DAComCon.FnExecute(strUnqID, "UPDATE SAM_tSequence SET NextValue = NextValue + 1 WHERE Purpose = @p0 AND BrID = @p1", strPurpose, strBrID)
            Return DAComCon.FnGetDS(strUnqID, "SELECT @p0 AS Value, @p1 AS Changed", strCurrent, If(strCurrent = strValue, "0", "1")).GetXml()
        End Function

        Friend Function GetValue(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Dim ds As DataSet = New TTDeveloper.StrManip().FnXMLToDS(GetNextValue(strUnqID, strPurpose, strBrID))
            Return ds.Tables(0).Rows(0)("Value")
        End Function
    End Class
End Namespace
