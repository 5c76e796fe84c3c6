Imports System.IO

Namespace Global.WELNONOFRW.FRW.TTDeveloper
    ''' <summary>
    ''' String, XML and resource helpers of the framework.
    ''' </summary>
    Public Class StrManip
        Private Shared Messages As Dictionary(Of String, String)

        ''' <summary>
        ''' Reads XML into a DataSet with string columns. A schema (XSD) given fixes the tables and
        ''' columns; without one the XML's own inline schema, or else its shape, does. Empty XML gives
        ''' an empty DataSet.
        ''' </summary>
        Public Function FnXMLToDS(ByVal strXML As String, Optional ByVal strSchema As String = "") As DataSet
            Dim ds As New DataSet
            If String.IsNullOrEmpty(strXML) Then Return ds
            If Not String.IsNullOrEmpty(strSchema) Then
                ds.ReadXmlSchema(New StringReader(strSchema))
                ds.ReadXml(New StringReader(strXML), XmlReadMode.IgnoreSchema)
            Else
                ds.ReadXml(New StringReader(strXML), XmlReadMode.Auto)
            End If
            Return ds
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return ds.GetXml()
        End Function

        ''' <summary>
        ''' Writes every row as one element whose attributes are the row's columns, e.g.
        ''' &lt;NewDataSet&gt;&lt;ITEMDET InstrNo="1" /&gt;&lt;/NewDataSet&gt;. A null column is written as "".
        ''' A set without rows keeps its start and end tags, as the screens join sets by removing them.
        ''' </summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim xd As New XmlDocument
            Dim xRoot As XmlElement = ToAttrElement(xd, ds)
            xRoot.IsEmpty = False
            xd.AppendChild(xRoot)
            Return xd.OuterXml
        End Function

        Friend Shared Function ToAttrElement(ByVal xd As XmlDocument, ByVal ds As DataSet) As XmlElement
            Dim xRoot As XmlElement = xd.CreateElement(XmlConvert.EncodeLocalName(If(ds Is Nothing, "NewDataSet", ds.DataSetName)))
            If ds Is Nothing Then Return xRoot
            For Each dt As DataTable In ds.Tables
                For Each dr As DataRow In dt.Rows
                    If dr.RowState = DataRowState.Deleted Then Continue For
                    Dim xRow As XmlElement = xd.CreateElement(XmlConvert.EncodeLocalName(dt.TableName))
                    For Each dc As DataColumn In dt.Columns
                        xRow.SetAttribute(XmlConvert.EncodeLocalName(dc.ColumnName), Convert.ToString(dr(dc), Globalization.CultureInfo.InvariantCulture))
                    Next
                    xRoot.AppendChild(xRow)
                Next
            Next
            Return xRoot
        End Function

        ''' <summary>
        ''' The text of a message code from the project's message file (Messages.txt). The file
        ''' holds one language; an unknown code is returned as it is.
        ''' </summary>
        Public Function FNReadResource(ByVal strCode As String, Optional ByVal strLang As String = "en-US", Optional ByVal strType As String = "MSG") As String
            If Messages Is Nothing Then
                Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using rdr As New StreamReader(GetType(StrManip).Assembly.GetManifestResourceStream("WELNONO.Messages.txt"))
                    Do While rdr.Peek() >= 0
                        Dim strLine As String = rdr.ReadLine()
                        Dim i As Integer = strLine.IndexOf("="c)
                        If i > 0 AndAlso Not strLine.StartsWith("#") Then dic(strLine.Substring(0, i).Trim()) = strLine.Substring(i + 1).Trim()
                    Loop
                End Using
                Messages = dic
            End If
            Dim strText As String = Nothing
            If strCode IsNot Nothing AndAlso Messages.TryGetValue(strCode, strText) Then Return strText
            Return strCode
        End Function
    End Class
End Namespace
