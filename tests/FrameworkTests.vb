Imports WELNONO.BRValidation

''' <summary>
''' The business rules every screen's save rests on (SAM_tBRRule), checked against the XML forms
''' the screens hand in.
''' </summary>
Public Class FrameworkTests
    <Fact>
    Public Sub BusinessRulesCompareNumbersDatesAndColumnsOnEveryRow()
        TestDb.Fresh()
        TestDb.Exec("INSERT INTO SAM_tBRRule VALUES ('M1','A',1,'ITEMDET','Amt','>','0','V002'), ('M1','A',2,'ITEMDET','ChqDt','<=','@DepDt','V007'), ('M1','A',3,'HDR','Ref','REQ','','V017')")
        Dim objBR As New ClsBRValidation
        Dim strOk As String = "<X><HDR><Ref>R1</Ref></HDR><ITEMDET Amt=""10"" ChqDt=""2026-01-05"" DepDt=""2026-01-10"" /><ITEMDET Amt=""9"" ChqDt=""2026-01-10"" DepDt=""2026-01-10"" /></X>"
        Assert.Equal("-1", objBR.FnBrValidation("M1", strOk, "A", "t", "en-US")(0))

        ' A grid unescaped by the screen keeps its attributes quoted with &quot;; its second row breaks the date rule.
        Dim strGrid As String = "<X><HDR Ref=""R1"" /><TBLCONTROL DataGrid1=""<NewDataSet><ITEMDET Amt=&quot;10&quot; ChqDt=&quot;2026-01-05&quot; DepDt=&quot;2026-01-10&quot; /><ITEMDET Amt=&quot;10&quot; ChqDt=&quot;2026-02-01&quot; DepDt=&quot;2026-01-10&quot; /></NewDataSet>"" /></X>"
        Dim arrRet() As String = objBR.FnBrValidation("M1", strGrid, "A", "t", "en-US")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V007", TestDb.Codes(arrRet(1)))
        Assert.Contains("ChqDt must be within 2026-01-10", arrRet(1))

        ' An amount of 0 is not above 0, and an empty required column fails too.
        Assert.Equal("V002,V017", TestDb.Codes(objBR.FnBrValidation("M1", "<X><HDR Ref="""" /><ITEMDET Amt=""0"" ChqDt=""2026-01-01"" DepDt=""2026-01-01"" /></X>", "A", "t", "en-US")(1)))
    End Sub
End Class
