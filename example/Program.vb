''' <summary>
''' Does the screen host's part for one call: creates the screen class named on the command line,
''' sets ScrXmlSchema and ScrXmlCaption, calls one Fn method with a request XML file and prints
''' the status and the XML returned.
''' Usage: Example SCREEN METHOD REQUEST.xml [--schema F] [--caption F] [--override]
'''        [--ctrl NAME] [--event NAME] [--purpose P] [--flags YN-Y-] [--focus CTL] [--newrow]
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Usage: Example SCREEN METHOD REQUEST.xml [--schema F] [--caption F] [--override] [--ctrl NAME] [--event NAME] [--purpose P] [--flags YN-Y-] [--focus CTL] [--newrow]")
            Return 2
        End If
        Dim opts As New Dictionary(Of String, String)
        For i As Integer = 3 To args.Length - 1
            If args(i) = "--override" OrElse args(i) = "--newrow" Then
                opts(args(i)) = "Y"
            ElseIf i + 1 < args.Length Then
                opts(args(i)) = args(i + 1)
                i += 1
            End If
        Next
        Dim tScreen As Type = GetType(WELNONO.OM_BRS.OM_Batch_Open_Close).Assembly.GetType("WELNONO." & args(0), True)
        Dim objScreen As Object = Activator.CreateInstance(tScreen)
        objScreen.ScrXmlSchema = If(opts.ContainsKey("--schema"), IO.File.ReadAllText(opts("--schema")), "")
        objScreen.ScrXmlCaption = If(opts.ContainsKey("--caption"), IO.File.ReadAllText(opts("--caption")), "")
        Dim strXML As String = IO.File.ReadAllText(args(2))
        Dim blnOverride As Boolean = opts.ContainsKey("--override")
        Dim objResult As Object
        Select Case args(1)
            Case "FnCallFrmUIEvent"
                objResult = objScreen.FnCallFrmUIEvent(strXML, opts("--ctrl"), opts("--event"), blnOverride)
            Case "FnRtnListItem"
                objResult = objScreen.FnRtnListItem(opts("--purpose"), strXML)
            Case "FnTaskGroup"
                Dim dsTask As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXML)
                Dim strFlags As String = If(opts.ContainsKey("--flags"), opts("--flags"), "").PadRight(5, "-"c)
                Dim arrFlag(4) As Char
                For i As Integer = 0 To 4
                    arrFlag(i) = If(strFlags(i) = "-"c, Chr(0), strFlags(i))
                Next
                objScreen.FnTaskGroup(dsTask, opts("--ctrl"), arrFlag(0), arrFlag(1), arrFlag(2), arrFlag(3), arrFlag(4), If(opts.ContainsKey("--focus"), opts("--focus"), Nothing), opts.ContainsKey("--newrow"))
                objResult = dsTask.GetXml()
            Case Else
                objResult = CallByName(objScreen, args(1), CallType.Method, strXML, blnOverride)
        End Select
        If TypeOf objResult Is String() Then
            Console.WriteLine("status: " & CType(objResult, String())(0))
            Console.WriteLine(CType(objResult, String())(1))
        Else
            Console.WriteLine(objResult)
        End If
        Return 0
    End Function
End Module
