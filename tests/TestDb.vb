Imports TTDataAccess.FRW.TTDataAccess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: a new SQLite database for each test, seeding, and the request envelope the
''' screen host sends.
''' </summary>
Public Module TestDb
    Public Sub Fresh()
        Environment.SetEnvironmentVariable(WELNONOFRW.FRW.CBS_Config.CBS_Config.CnStrSetting, "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), "welnono-test-" & Guid.NewGuid().ToString("N") & ".db"))
    End Sub

    Public Sub Exec(ByVal strSql As String, ByVal ParamArray Args() As Object)
        DAComCon.FnExecute(Nothing, strSql, Args)
    End Sub

    Public Function Query(ByVal strSql As String, ByVal ParamArray Args() As Object) As DataTable
        Return DAComCon.FnGetDS(Nothing, strSql, Args).Tables(0)
    End Function

    ''' <summary>
    ''' The envelope: event variables and the screen's data block (rows as XML elements).
    ''' </summary>
    Public Function Request(ByVal strOprtn As String, ByVal strMnuID As String, ByVal strDetail As String, Optional ByVal strUsrID As String = "MAKER", Optional ByVal strBrID As String = "001", Optional ByVal strBusnsDt As String = "2026-12-15", Optional ByVal strDtTime As String = "2026-12-15 10:00:00") As String
        Return "<WELNONO><EVENTVAR evScrId=""" & strMnuID & """ evUsrId=""" & strUsrID & """ evUsrBrwLang=""en-US"" evOprtnTag=""" & strOprtn & """ evMnuId=""" & strMnuID & """ evBusnsDt=""" & strBusnsDt & """ evDateTime=""" & strDtTime & """ evBrId=""" & strBrID & """ /><DETAIL>" & strDetail & "</DETAIL><ERRMSG /></WELNONO>"
    End Function

    ''' <summary>
    ''' The message codes of a response, e.g. "V017,P001".
    ''' </summary>
    Public Function Codes(ByVal strResponse As String) As String
        Dim xd As New XmlDocument
        xd.LoadXml(strResponse)
        Return String.Join(",", xd.SelectNodes("//ERRMSG/MSG").Cast(Of XmlElement)().Select(Function(x) x.GetAttribute("CODE")))
    End Function
End Module
