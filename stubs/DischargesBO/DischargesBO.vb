' Stand-in for the DischargesBO components, which can't be had here. Each class reads its
' records from the Discharges database (through System.Data.SqlClient, at the connection string
' in the environment variable DISCHARGES_BO_CN that the start command sets) and answers them as
' the XML its callers read. Columns named as paths ("Soldier/Name/Full", "PayGrade/@Code") become
' nested elements, a last step starting with "@" an attribute.
Imports System.Data.SqlClient
Imports System.Xml

Public MustInherit Class BasicBO

    Protected Shared Function Query(ByVal sSQL As String, ByVal lID As Long) As DataTable
        Using oCN As New SqlConnection(Environment.GetEnvironmentVariable("DISCHARGES_BO_CN"))
            oCN.Open()
            Dim oCMD As New SqlCommand(sSQL, oCN)
            oCMD.Parameters.AddWithValue("@ID", lID)
            Dim oTable As New DataTable()
            oTable.Load(oCMD.ExecuteReader())
            Return oTable
        End Using
    End Function

    Protected Shared Function Text(ByVal oValue As Object) As String
        If TypeOf oValue Is Date Then Return CDate(oValue).ToString("yyyy-MM-ddTHH:mm:ss")
        Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Writes each non-null column of the row but its ID under oElement along the column's path.
    Protected Shared Sub AddColumns(ByVal oElement As XmlElement, ByVal oRow As DataRow)
        For Each oColumn As DataColumn In oRow.Table.Columns
            If IsDBNull(oRow(oColumn)) OrElse oColumn.ColumnName = "ID" Then Continue For
            Dim asSteps() As String = oColumn.ColumnName.Split("/"c)
            Dim oParent As XmlElement = oElement
            For i As Integer = 0 To asSteps.Length - 2
                Dim oChild As XmlElement = oParent.Item(asSteps(i))
                If oChild Is Nothing Then oChild = oParent.AppendChild(oElement.OwnerDocument.CreateElement(asSteps(i)))
                oParent = oChild
            Next
            Dim sLast As String = asSteps(asSteps.Length - 1)
            If sLast.StartsWith("@") Then
                oParent.SetAttribute(sLast.Substring(1), Text(oRow(oColumn)))
            Else
                oParent.AppendChild(oElement.OwnerDocument.CreateElement(sLast)).InnerText = Text(oRow(oColumn))
            End If
        Next
    End Sub

    ' <sRoot><sRecord ID="..">columns</sRecord>...</sRoot>, one record for each id of the list found.
    Protected Shared Function RecordsXML(ByVal sRoot As String, ByVal sRecord As String, ByVal sSQL As String,
                                         ByVal sIDList As String) As String
        Dim oXML As New XmlDocument()
        Dim oRoot As XmlElement = oXML.AppendChild(oXML.CreateElement(sRoot))
        For Each sID As String In sIDList.Split(","c)
            If sID.Trim.Length = 0 Then Continue For
            For Each oRow As DataRow In Query(sSQL, CLng(sID)).Rows
                Dim oRecord As XmlElement = oRoot.AppendChild(oXML.CreateElement(sRecord))
                oRecord.SetAttribute("ID", Text(oRow("ID")))
                AddColumns(oRecord, oRow)
            Next
        Next
        Return oXML.OuterXml
    End Function

End Class

Public Class DD214BO
    Inherits BasicBO

    Public Function FetchMultipleByID(ByVal sSessionKey As String, ByVal sIDList As String) As String
        Return RecordsXML("DD214s", "DD214", "SELECT ID, Name AS ""Soldier/Name/Full"" FROM DD214 WHERE ID = @ID", sIDList)
    End Function

    Public Function DD215FetchByID(ByVal sSessionKey As String, ByVal lID As Long) As String
        Return DD215FetchMultipleByID(sSessionKey, CStr(lID))
    End Function

    ' Each correction becomes <Corrections><Correction Number="n" ItemNumberChanged="..">text</Correction>.
    Public Function DD215FetchMultipleByID(ByVal sSessionKey As String, ByVal sIDList As String) As String
        Dim oXML As New XmlDocument()
        oXML.LoadXml(RecordsXML("DD215s", "DD215", "SELECT * FROM DD215 WHERE ID = @ID", sIDList))
        For Each oRecord As XmlElement In oXML.SelectNodes("DD215s/DD215")
            Dim oCorrections As XmlElement = oRecord.AppendChild(oXML.CreateElement("Corrections"))
            For Each oRow As DataRow In Query("SELECT * FROM DD215Corrections WHERE DD215ID = @ID ORDER BY Number", CLng(oRecord.GetAttribute("ID"))).Rows
                Dim oCorrection As XmlElement = oCorrections.AppendChild(oXML.CreateElement("Correction"))
                oCorrection.SetAttribute("Number", Text(oRow("Number")))
                oCorrection.SetAttribute("ItemNumberChanged", Text(oRow("ItemNumberChanged")))
                oCorrection.InnerText = Text(oRow("Correction"))
            Next
        Next
        Return oXML.OuterXml
    End Function

End Class

Public Class NGB22BO
    Inherits BasicBO

    Public Function FetchByID(ByVal sSessionKey As String, ByVal lID As Long) As String
        Return RecordsXML("NGB22s", "NGB22", "SELECT * FROM NGB22 WHERE ID = @ID", CStr(lID))
    End Function

End Class

Public Class DA4836BO
    Inherits BasicBO

    ' The ADO rowset form: <xml><rs:data><z:row field="value" .../></rs:data></xml>.
    Public Function DA4836Fetch(ByVal sSessionKey As String, ByVal lID As Long) As String
        Const RS As String = "urn:schemas-microsoft-com:rowset", Z As String = "#RowsetSchema"
        Dim oXML As New XmlDocument()
        Dim oRoot As XmlElement = oXML.AppendChild(oXML.CreateElement("xml"))
        oRoot.SetAttribute("xmlns:rs", RS)
        oRoot.SetAttribute("xmlns:z", Z)
        Dim oData As XmlElement = oRoot.AppendChild(oXML.CreateElement("rs", "data", RS))
        For Each oRow As DataRow In Query("SELECT * FROM DA4836 WHERE ID = @ID", lID).Rows
            Dim oZRow As XmlElement = oData.AppendChild(oXML.CreateElement("z", "row", Z))
            For Each oColumn As DataColumn In oRow.Table.Columns
                If Not IsDBNull(oRow(oColumn)) Then oZRow.SetAttribute(oColumn.ColumnName, Text(oRow(oColumn)))
            Next
        Next
        Return oXML.OuterXml
    End Function

End Class
