' Adds quantity takeoff rows to a QtyDeterm node. The row text comes from clsQTakeoffRow, built
' from the formula and a fresh value of AddrGenerator.GetNextZNAddr. It is stored in the Row
' attribute of a new QTakeoff inside a new QDetermItem. When CtlgAssign is set, its CtlgID and
' CtlgCode are copied into a new assignment on that QDetermItem through clsCtlgBuilder.
' XMLDocument, QtyDeterm and AddrGenerator must be set first, and NS as well when CtlgAssign is
' used.
Imports System.Xml


Friend Class clsQtyDetermBuilder

    Public XMLDocument As XmlDocument
    Public CtlgAssign As XmlNode
    Public QtyDeterm As XmlNode

    Public AddrGenerator As clsREBAddrBuilder
    Public NS As XmlNamespaceManager


    ''' <summary>
    ''' Each call takes one new value from GetNextZNAddr and appends exactly one QDetermItem at the
    ''' end of QtyDeterm.
    ''' </summary>
    Public Sub AddVariableFormulaToQtyDeterm(ByVal AValue As String)
        AddQTakeoff(MakeTakeoffFromVariableFormula(AValue))
    End Sub

    Public Sub AddValueFormulaToQtyDeterm(ByVal AValue As String)
        AddQTakeoff(MakeTakeoffFromValueFormula(AValue))
    End Sub


    Private Function MakeTakeoffFromVariableFormula(ByVal AValue As String) As String
        Dim result As String = String.Empty

        result = clsQTakeoffRow.VariableFormulaToString(AValue, _
                                                           AddrGenerator.GetNextZNAddr.ToString)

        Return result
    End Function


    Private Function MakeTakeoffFromValueFormula(ByVal AValue As String) As String
        Dim result As String = String.Empty

        result = clsQTakeoffRow.ValueFormulaToString(AValue, _
                                                           AddrGenerator.GetNextZNAddr.ToString)

        Return result
    End Function

    ''' <summary>
    ''' The QDetermItem is attached before its children are created. The CtlgAssign is appended
    ''' after the QTakeoff, so it follows it in document order.
    ''' </summary>
    Private Sub AddQTakeoff(ByVal AValue As String)
        Dim LQDetermItem As XmlElement
        LQDetermItem = XMLDocument.CreateElement("QDetermItem", XMLDocument.DocumentElement.NamespaceURI)
        LQDetermItem.Attributes.RemoveAll()
        QtyDeterm.AppendChild(LQDetermItem)


        Dim LQTakeoff As XmlElement
        LQTakeoff = XMLDocument.CreateElement("QTakeoff", XMLDocument.DocumentElement.NamespaceURI)
        Dim rowAttr As XmlAttribute
        rowAttr = XMLDocument.CreateAttribute("Row")
        rowAttr.InnerText = AValue
        LQTakeoff.Attributes.Append(rowAttr)
        LQDetermItem.AppendChild(LQTakeoff)

        If Not IsNothing(CtlgAssign) Then
            Dim CtlgBuilder As New clsCtlgBuilder
            CtlgBuilder.XMLDocument = XMLDocument
            ' Only the texts are copied, so the new assignment does not depend on the source node.
            ' CtlgAssign must contain x:CtlgID and x:CtlgCode children, otherwise reading
            ' InnerText fails.
            CtlgBuilder.AddCtlgAssign(LQDetermItem, _
                                        CtlgAssign.SelectSingleNode("x:CtlgID", NS).InnerText, _
                                        CtlgAssign.SelectSingleNode("x:CtlgCode", NS).InnerText)
        End If
    End Sub
End Class
