Imports System.IO

Imports Calrevel.Data

Public Class XMLWriter

    Private msConnectString As String
    Private mintQueryTimeout As Short
    Private mintLoginTimeout As Short

    Public Enum visXMLWriterError
        visXWErrOK = 0
        visXWErrUnkown = 1
        visXWErrXML = 2
        visXWErrFile = 3
        visXWErrDependancy = 4
        visXWErrArgument = 5

        'Database Execution Errors
        visXWErrDBConnect = 100
        visXWErrDBExecute = 101

    End Enum

    ' Constants used in Serialise SQL
    Private Const CALREVEL_NS As String = "Calrevel.example\XML\DataOutput"

    ''' <summary>
    ''' SQLArray is two-dimensional. For each index of its second dimension, row 0 holds an element
    ''' name and row 1 holds the SQL. Each query becomes a Name_Items element under the root,
    ''' holding one Name element per result row with one attribute per column. For example, Customer
    ''' gives &lt;Customer_Items&gt;&lt;Customer Id="1"/&gt;&lt;/Customer_Items&gt;. The caller
    ''' supplies the DCEngine.
    ''' </summary>
    Public Function SerializeSQL(ByVal SQLArray As Object, _
                                 ByRef oRS As DCEngine, _
                                 ByRef XMLFileName As String, _
                                 ByRef OutcomeMessage As String) As visXMLWriterError


        Dim lngRecords As Integer
        Dim i As Integer

        Dim o_node2 As Xml.XmlElement
        Dim o_node3 As Xml.XmlElement
        Dim o_PI As Xml.XmlProcessingInstruction
        Dim o_TopNode As Xml.XmlNode
        Dim oXD As Xml.XmlDocument
        Dim bMoved As Boolean

        On Error GoTo ErrorTrap
        oXD = Nothing

        If Not IsArray(SQLArray) Then
            SerializeSQL = visXMLWriterError.visXWErrArgument
            XMLFileName = ""
            OutcomeMessage = "SQL Array Not Initialised As Array"
            Exit Function
        End If

        If IsNothing(SQLArray) Then
            SerializeSQL = visXMLWriterError.visXWErrArgument
            XMLFileName = ""
            OutcomeMessage = "SQL Array Is Empty"
            Exit Function
        End If

        ' Resume Next applies only around creating the document, so a failure there maps to
        ' visXWErrDependancy.
        On Error Resume Next
        oXD = New Xml.XmlDocument
        If Err.Number <> 0 Then
            SerializeSQL = visXMLWriterError.visXWErrDependancy
            XMLFileName = ""
            OutcomeMessage = "Error Creating XMLDocument Object"
            Exit Function
        End If

        On Error GoTo ErrorTrap

        'set document properties
        oXD.PreserveWhitespace = False

        'insert XML Tag
        o_PI = oXD.CreateProcessingInstruction("xml", "version='1.0'")
        ' The document is still empty, so the reference node is Nothing and InsertBefore adds the
        ' declaration as the first node.
        oXD.InsertBefore(o_PI, oXD.ChildNodes.Item(0))

        'Create TopNode
        o_TopNode = oXD.CreateNode(System.Xml.XmlNodeType.Element, "CalrevelData", CALREVEL_NS)
        oXD.AppendChild(o_TopNode)

        'Create Internal Documentation header
        Dim o_com As Xml.XmlComment
        o_com = oXD.CreateComment("Calrevel Example Software Ltd - All Rights Reserved")
        o_TopNode.AppendChild(o_com)

        'do Get Items
        For i = LBound(SQLArray, 2) To UBound(SQLArray, 2)

            'open Recordset
            If Not oRS.OpenResultSet(SQLArray(1, i)) Or Err.Number <> 0 Then
                SerializeSQL = visXMLWriterError.visXWErrDBExecute
                XMLFileName = ""
                OutcomeMessage = "Error Opening Recordset " & i & " SQL=: " & SQLArray(1, i)
                Exit Function
            End If
            ' Only the root is created in CALREVEL_NS. This and the row elements get an empty
            ' namespace, so they are not in the root's namespace.
            o_node2 = oXD.CreateNode(System.Xml.XmlNodeType.Element, SQLArray(0, i) & "_Items", "")
            o_TopNode.AppendChild(o_node2)

            bMoved = oRS.ResultsMoveFirstRow

            Do While bMoved
                lngRecords = lngRecords + 1
                o_node3 = oXD.CreateNode(System.Xml.XmlNodeType.Element, SQLArray(0, i), "")

                For j As Integer = 0 To oRS.ResultsNumCols - 1
                    ' A database null is written as the text NULL, not as an empty attribute.
                    o_node3.SetAttribute(oRS.ResultsColName(j), IIf(IsDBNull(oRS.ResultsValue(j)), "NULL", oRS.ResultsValue(j)))
                Next

                o_node2.AppendChild(o_node3)
                bMoved = oRS.ResultsMoveNextRow
            Loop
            lngRecords = 0

            ' Clears each result set before the next query opens one on the same engine.
            oRS.ResultsClear()
        Next i

        ' With an empty file name the document is built but not saved, and it is not handed back
        ' to the caller.
        If XMLFileName <> "" Then
            On Error Resume Next

            oXD.Save(XMLFileName)
            If Err.Number <> 0 Then
                ' The message is built before XMLFileName is cleared, so it still names the file.
                OutcomeMessage = "Error Persisting XML to File: " & XMLFileName
                XMLFileName = ""
                SerializeSQL = visXMLWriterError.visXWErrFile
                Exit Function
            End If

            On Error GoTo ErrorTrap
        End If

        'return accordingly
        SerializeSQL = visXMLWriterError.visXWErrOK
        OutcomeMessage = "OK"

CleanUp:
        ' Clean Up
        If Not oXD Is Nothing Then
            oXD = Nothing
        End If

        Exit Function

ErrorTrap:
        ' Any other error clears the engine's results and ends through CleanUp with
        ' visXWErrUnkown. XMLFileName is left as it was passed in.
        If oRS IsNot Nothing Then oRS.ResultsClear()
        SerializeSQL = visXMLWriterError.visXWErrUnkown
        OutcomeMessage = "SystemError: " & Err.Number & "ErrorDesc: " & Err.Description
        Resume CleanUp

    End Function

End Class
