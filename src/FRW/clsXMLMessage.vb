Imports System.IO
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.WELNONOFRW.FRW.TTXMLMessage
    ''' <summary>
    ''' Reads and writes the screen envelope:
    ''' &lt;WELNONO&gt;&lt;EVENTVAR evUsrId=".." .../&gt;&lt;DETAIL&gt;rows&lt;/DETAIL&gt;&lt;ERRMSG&gt;..&lt;/ERRMSG&gt;&lt;/WELNONO&gt;.
    ''' The data block is the element beside EVENTVAR and ERRMSG; its name is the DataSet's name.
    ''' </summary>
    Public Class clsXMLMessage
        Private Const EventTag As String = "EVENTVAR"
        Private Const ErrTag As String = "ERRMSG"

        ''' <summary>
        ''' Fills Coln(0) with the event variables (each item a {name, value} pair keyed by its name) and DS with the data block, read through
        ''' strSchema when one is given.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet, ByRef StrErrMsg As String, ByVal strSchema As String) As String
            Dim xd As XmlDocument = LoadEnvelope(strXML)
            Dim colEv As New Collection
            Dim xEv As XmlElement = xd.DocumentElement(EventTag)
            If xEv IsNot Nothing Then
                For Each xAttr As XmlAttribute In xEv.Attributes
                    colEv.Add(New String() {xAttr.Name, xAttr.Value}, xAttr.Name)
                Next
            End If
            Coln = New Collection() {colEv}
            FillData(xd, DS, strSchema)
            If StrErrMsg Is Nothing Then StrErrMsg = "<ERRMSG></ERRMSG>"
            Return "-1"
        End Function

        ''' <summary>
        ''' Fills table 0 row 0 of dsEvent with the event variables (evScrId, evUsrId ...) as
        ''' columns, and DS with the data block.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef dsEvent As DataSet, ByRef DS As DataSet, ByRef StrErrMsg As String) As String
            Dim xd As XmlDocument = LoadEnvelope(strXML)
            If dsEvent Is Nothing Then dsEvent = New DataSet
            dsEvent.Reset()
            Dim dt As DataTable = dsEvent.Tables.Add(EventTag)
            Dim dr As DataRow = dt.NewRow
            Dim xEv As XmlElement = xd.DocumentElement(EventTag)
            If xEv IsNot Nothing Then
                For Each xAttr As XmlAttribute In xEv.Attributes
                    dt.Columns.Add(xAttr.Name, GetType(String))
                    dr(xAttr.Name) = xAttr.Value
                Next
            End If
            dt.Rows.Add(dr)
            FillData(xd, DS, "")
            If StrErrMsg Is Nothing Then StrErrMsg = "<ERRMSG></ERRMSG>"
            Return "-1"
        End Function

        ''' <summary>
        ''' The response in the request's envelope: the event variables of Coln, DS with its rows
        ''' as attributes, and the messages of StrErrMsg.
        ''' </summary>
        Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal DS As DataSet, Optional ByVal StrErrMsg As String = "<ERRMSG></ERRMSG>") As String
            Dim xd As New XmlDocument
            Dim xRoot As XmlElement = xd.AppendChild(xd.CreateElement("WELNONO"))
            Dim xEv As XmlElement = xRoot.AppendChild(xd.CreateElement(EventTag))
            If Coln IsNot Nothing AndAlso Coln.Length > 0 AndAlso Coln(0) IsNot Nothing Then
                For Each arrEv As String() In Coln(0)
                    xEv.SetAttribute(arrEv(0), arrEv(1))
                Next
            End If
            xRoot.AppendChild(StrManip.ToAttrElement(xd, DS))
            xRoot.AppendChild(xd.ImportNode(ErrElement(StrErrMsg), True))
            Return xd.OuterXml
        End Function

        ''' <summary>
        ''' Appends one &lt;MSG CODE TYPE TEXT /&gt; to an ERRMSG string. strParam, when given, fills the
        ''' text's placeholders.
        ''' </summary>
        Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strText As String, Optional ByVal strParam As String = "") As String
            Dim xErr As XmlElement = ErrElement(StrErrMsg)
            Dim xMsg As XmlElement = xErr.OwnerDocument.CreateElement("MSG")
            xMsg.SetAttribute("CODE", strCode)
            xMsg.SetAttribute("TYPE", strType)
            xMsg.SetAttribute("TEXT", If(String.IsNullOrEmpty(strParam), strText, FnAssgnMsgParam(strParam, strText)))
            xErr.AppendChild(xMsg)
            Return xErr.OuterXml
        End Function

        ''' <summary>
        ''' Fills the placeholders {0}, {1} ... of strMsg from the "|"-separated strValues.
        ''' </summary>
        Public Shared Function FnAssgnMsgParam(ByVal strValues As String, ByVal strMsg As String) As String
            Dim arrVal() As String = If(strValues, "").Split("|"c)
            For i As Integer = 0 To arrVal.Length - 1
                strMsg = Replace(strMsg, "{" & i & "}", arrVal(i))
            Next
            Return strMsg
        End Function

        ''' <summary>
        ''' The caption of a column from the screen's caption XML, e.g.
        ''' &lt;CAPTION&gt;&lt;SAM_tPDC ChequeDt="Cheque Date" /&gt;&lt;/CAPTION&gt;; the column name when none is given.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal strCaption As String, ByVal strTable As String, ByVal strColumn As String) As String
            If Not String.IsNullOrEmpty(strCaption) Then
                Dim xd As New XmlDocument
                xd.LoadXml(strCaption)
                For Each xTbl As XmlElement In xd.GetElementsByTagName(strTable)
                    If xTbl.HasAttribute(strColumn) Then Return xTbl.GetAttribute(strColumn)
                Next
            End If
            Return strColumn
        End Function

        Private Shared Function LoadEnvelope(ByVal strXML As String) As XmlDocument
            Dim xd As New XmlDocument
            xd.LoadXml(strXML)
            Return xd
        End Function

        Private Sub FillData(ByVal xd As XmlDocument, ByRef DS As DataSet, ByVal strSchema As String)
            If DS Is Nothing Then DS = New DataSet
            Dim strName As String = DS.DataSetName
            DS.Reset()
            For Each xNode As XmlNode In xd.DocumentElement.ChildNodes
                If TypeOf xNode Is XmlElement AndAlso xNode.Name <> EventTag AndAlso xNode.Name <> ErrTag Then
                    If Not String.IsNullOrEmpty(strSchema) Then DS.ReadXmlSchema(New StringReader(strSchema))
                    DS.ReadXml(New StringReader(xNode.OuterXml), If(String.IsNullOrEmpty(strSchema), XmlReadMode.InferSchema, XmlReadMode.IgnoreSchema))
                    Exit For
                End If
            Next
            If strName <> "NewDataSet" Then DS.DataSetName = strName
        End Sub

        Private Shared Function ErrElement(ByVal StrErrMsg As String) As XmlElement
            Dim xd As New XmlDocument
            If Not String.IsNullOrEmpty(StrErrMsg) Then
                Try
                    xd.LoadXml(StrErrMsg)
                Catch ex As XmlException
                    xd = New XmlDocument
                    Dim xText As XmlElement = xd.AppendChild(xd.CreateElement(ErrTag)).AppendChild(xd.CreateElement("MSG"))
                    xText.SetAttribute("TEXT", StrErrMsg)
                    Return xd.DocumentElement
                End Try
                If xd.DocumentElement.Name = ErrTag Then Return xd.DocumentElement
                Dim xFound As XmlElement = xd.GetElementsByTagName(ErrTag).Item(0)
                If xFound IsNot Nothing Then Return xFound
            End If
            xd = New XmlDocument
            Return xd.AppendChild(xd.CreateElement(ErrTag))
        End Function
    End Class
End Namespace
