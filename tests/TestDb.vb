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

    ''' <summary>Points the setting at a copy of the database, as if the data had moved on.</summary>
    Public Sub CopyAside()
        Dim strFile As String = Environment.GetEnvironmentVariable(WELNONOFRW.FRW.CBS_Config.CBS_Config.CnStrSetting).Substring("Data Source=".Length)
        IO.File.Copy(strFile, strFile & ".copy.db")
        Environment.SetEnvironmentVariable(WELNONOFRW.FRW.CBS_Config.CBS_Config.CnStrSetting, "Data Source=" & strFile & ".copy.db")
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

    ''' <summary>The first column of the first row of a query, as text.</summary>
    Public Function Scalar(ByVal strSql As String, ByVal ParamArray Args() As Object) As String
        Return Convert.ToString(Query(strSql, Args).Rows(0)(0))
    End Function

    ''' <summary>A new screen object (type name below WELNONO), as the host makes one per request.</summary>
    Public Function NewScreen(ByVal strType As String) As Object
        Dim objScreen As Object = Activator.CreateInstance(GetType(DAComCon).Assembly.GetType("WELNONO." & strType, True))
        objScreen.ScrXmlSchema = ""
        objScreen.ScrXmlCaption = ""
        Return objScreen
    End Function

    ''' <summary>An XSD of the DETAIL block: "Table:col,col;Table:col", every column a string attribute.</summary>
    Public Function Xsd(ByVal strSpec As String) As String
        Dim sb As New Text.StringBuilder("<xs:schema id=""DETAIL"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata""><xs:element name=""DETAIL"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded"">")
        For Each strTbl As String In strSpec.Split(";"c)
            Dim arr() As String = strTbl.Split(":"c)
            sb.Append("<xs:element name=""" & arr(0) & """><xs:complexType>")
            For Each strCol As String In arr(1).Split(","c)
                sb.Append("<xs:attribute name=""" & strCol & """ type=""xs:string""/>")
            Next
            sb.Append("</xs:complexType></xs:element>")
        Next
        Return sb.Append("</xs:choice></xs:complexType></xs:element></xs:schema>").ToString()
    End Function

    Public Const TaskRow As String = "<TBLOMTASK CTLID="""" ENABLE="""" VISIBLE="""" READONLY="""" ROWHIDE="""" CLEARCTL="""" FOCUSTOCTRL="""" />"

    Public Function Esc(ByVal strXml As String) As String
        Return Net.WebUtility.HtmlEncode(strXml)
    End Function

    ''' <summary>The attributes a="x" b="y" of the pairs "a", "x", "b", "y", each with a space before it.</summary>
    Public Function Attrs(ByVal ParamArray Pairs() As String) As String
        Dim sb As New Text.StringBuilder
        For i As Integer = 0 To Pairs.Length - 1 Step 2
            sb.Append(" " & Pairs(i) & "=""" & Esc(Pairs(i + 1)) & """")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The value of a column of the first row of a table in a response.</summary>
    Public Function Col(ByVal strResponse As String, ByVal strTable As String, ByVal strCol As String) As String
        Dim xd As New XmlDocument
        xd.LoadXml(strResponse)
        Return CType(xd.SelectSingleNode("//DETAIL/" & strTable), XmlElement).GetAttribute(strCol)
    End Function

    ''' <summary>The rows of a grid column of TBLCONTROL in a response (none when it is empty).</summary>
    Public Function GridOf(ByVal strResponse As String, Optional ByVal strGridCol As String = "DataGrid1") As DataTable
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Col(strResponse, "TBLCONTROL", strGridCol))
        Return If(ds.Tables.Count = 0, New DataTable(), ds.Tables(0))
    End Function
End Module
