' Stands in for the host program's library UCClient (which can't be had): the packet types
' that the plug-in calls, each one wrapping an XmlElement.
Imports System.Collections.Generic

Namespace UCClient

    ''' <summary>One XmlElement, read and written through paths of names split by "\".</summary>
    Public Class dbPacket
        Private m_Element As XmlElement

        Public Sub New()
            Me.New("Packet")
        End Sub

        Public Sub New(sName As String)
            Dim xDoc As New XmlDocument
            m_Element = CreateElementIn(xDoc, If(String.IsNullOrEmpty(sName), "Packet", sName), Nothing)
            xDoc.AppendChild(m_Element)
        End Sub

        ''' <summary>Values given as "key=value,key=value".</summary>
        Public Sub New(sName As String, sValues As String)
            Me.New(sName)
            For Each sPair As String In Split(sValues, ",")
                If InStr(sPair, "=") > 0 Then Value(Trim(Left(sPair, InStr(sPair, "=") - 1))) = Mid(sPair, InStr(sPair, "=") + 1)
            Next
        End Sub

        Public Sub New(xElement As XmlElement)
            m_Element = xElement
        End Sub

        Public ReadOnly Property XmlElement As XmlElement
            Get
                Return m_Element
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean
            Get
                Return m_Element IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return If(Valid, m_Element.Name, "")
            End Get
        End Property

        Public ReadOnly Property Id As String
            Get
                Return Value("Id")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return ChildElements(m_Element).Count
            End Get
        End Property

        Public ReadOnly Property OuterXml As String
            Get
                Return If(Valid, m_Element.OuterXml, "")
            End Get
        End Property

        Public ReadOnly Property InnerText As String
            Get
                Return If(Valid, m_Element.InnerText, "")
            End Get
        End Property

        ''' <summary>The text at the path, or the default where the element is missing.</summary>
        Default Public Property Value(sPath As String, Optional oDefault As Object = "") As Object
            Get
                Dim xNode As XmlElement = Find(sPath, False)
                If xNode Is Nothing Then Return oDefault
                Return xNode.InnerText
            End Get
            Set(oValue As Object)
                Dim xNode As XmlElement = Find(sPath, True)
                If xNode Is Nothing Then Exit Property
                If TypeOf oValue Is Date Then
                    ' Stored so that a text sort orders dates in time.
                    xNode.InnerText = CDate(oValue).ToString("yyyy-MM-ddTHH:mm:ss.fff")
                Else
                    xNode.InnerText = If(oValue Is Nothing, "", CStr(oValue))
                End If
            End Set
        End Property

        Public Function HasValue(sPath As String) As Boolean
            Dim xNode As XmlElement = Find(sPath, False)
            Return xNode IsNot Nothing AndAlso Len(xNode.InnerText) > 0
        End Function

        Public Function HasSubPacket(sPath As String) As Boolean
            Return Find(sPath, False) IsNot Nothing
        End Function

        ''' <summary>The element at the path, created when asked, or else an invalid packet.</summary>
        Public Property SubPacket(sPath As String, Optional bCreate As Boolean = False) As dbPacket
            Get
                Return New dbPacket(Find(sPath, bCreate))
            End Get
            Set(xValue As dbPacket)
                Dim xNode As XmlElement = Find(sPath, True)
                If xNode Is Nothing OrElse xValue Is Nothing OrElse Not xValue.Valid Then Exit Property
                Dim xCopy As XmlElement = CreateElementIn(xNode.OwnerDocument, xNode.Name, xNode.ParentNode)
                For Each xAttr As XmlAttribute In xValue.XmlElement.Attributes
                    xCopy.Attributes.Append(DirectCast(xNode.OwnerDocument.ImportNode(xAttr, True), XmlAttribute))
                Next
                For Each xChild As XmlNode In xValue.XmlElement.ChildNodes
                    xCopy.AppendChild(xNode.OwnerDocument.ImportNode(xChild, True))
                Next
                xNode.ParentNode.ReplaceChild(xCopy, xNode)
            End Set
        End Property

        ''' <summary>The child elements, those of one name, or the nodes an XPath selects.</summary>
        Public Function SubPackets(Optional sFilter As String = "") As List(Of dbPacket)
            Dim lResult As New List(Of dbPacket)
            If Not Valid Then Return lResult
            If InStr(sFilter, "/") > 0 OrElse InStr(sFilter, "[") > 0 Then
                For Each xNode As XmlNode In m_Element.SelectNodes(sFilter)
                    If TypeOf xNode Is XmlElement Then lResult.Add(New dbPacket(DirectCast(xNode, XmlElement)))
                Next
            Else
                For Each xChild As XmlElement In ChildElements(m_Element)
                    If Len(sFilter) = 0 OrElse String.Equals(xChild.Name, sFilter, StringComparison.OrdinalIgnoreCase) Then lResult.Add(New dbPacket(xChild))
                Next
            End If
            Return lResult
        End Function

        Public Property Attribute(sName As String) As String
            Get
                If Not Valid Then Return ""
                Return m_Element.GetAttribute(sName)
            End Get
            Set(sValue As String)
                If Valid Then m_Element.SetAttribute(sName, sValue)
            End Set
        End Property

        ''' <summary>A copy in a document of its own, renamed when a name is given.</summary>
        Public Function Clone(Optional sName As String = "") As dbPacket
            If Not Valid Then Return New dbPacket(DirectCast(Nothing, XmlElement))
            Dim xDoc As New XmlDocument
            Dim xCopy As XmlElement = DirectCast(xDoc.ImportNode(m_Element, True), XmlElement)
            xDoc.AppendChild(xCopy)
            Dim pCopy As New dbPacket(xCopy)
            If Len(sName) > 0 Then pCopy.Rename(sName)
            Return pCopy
        End Function

        ''' <summary>Copies the source's values in; empty ones only when bOverwriteEmpty.</summary>
        Public Sub Merge(pSource As dbPacket, bOverwriteEmpty As Boolean)
            If Not Valid OrElse pSource Is Nothing OrElse Not pSource.Valid Then Exit Sub
            MergeElement(pSource.XmlElement, m_Element, bOverwriteEmpty)
        End Sub

        Private Shared Sub MergeElement(xFrom As XmlElement, xTo As XmlElement, bOverwriteEmpty As Boolean)
            For Each xChild As XmlElement In ChildElements(xFrom)
                Dim xTarget As XmlElement = FindChild(xTo, xChild.Name)
                If ChildElements(xChild).Count > 0 Then
                    If xTarget Is Nothing Then
                        xTo.AppendChild(xTo.OwnerDocument.ImportNode(xChild, True))
                    Else
                        MergeElement(xChild, xTarget, bOverwriteEmpty)
                    End If
                ElseIf Len(xChild.InnerText) > 0 OrElse bOverwriteEmpty Then
                    If xTarget Is Nothing Then xTarget = DirectCast(xTo.AppendChild(CreateElementIn(xTo.OwnerDocument, xChild.Name, xTo)), XmlElement)
                    xTarget.InnerText = xChild.InnerText
                End If
            Next
        End Sub

        ''' <summary>Appends a copy of the packet as a child.</summary>
        Public Sub Append(pChild As dbPacket)
            If Not Valid OrElse pChild Is Nothing OrElse Not pChild.Valid Then Exit Sub
            m_Element.AppendChild(m_Element.OwnerDocument.ImportNode(pChild.XmlElement, True))
        End Sub

        ''' <summary>Orders the children by the text of one field.</summary>
        Public Sub Sort(sField As String, bAscending As Boolean)
            If Not Valid Then Exit Sub
            Dim lChildren As List(Of XmlElement) = ChildElements(m_Element)
            Dim lKeys As List(Of String) = lChildren.ConvertAll(Function(x) CStr(New dbPacket(x).Value(sField)))
            Dim aOrder As Integer() = Linq.Enumerable.Range(0, lChildren.Count).ToArray()
            Array.Sort(aOrder, Function(a, b)
                                   Dim iCompare As Integer = String.Compare(lKeys(a), lKeys(b), StringComparison.OrdinalIgnoreCase)
                                   Return If(iCompare = 0, a.CompareTo(b), If(bAscending, iCompare, -iCompare))
                               End Function)
            For Each i As Integer In aOrder
                m_Element.AppendChild(lChildren(i))
            Next
        End Sub

        Public Sub Rename(sName As String)
            If Not Valid OrElse m_Element.Name = sName Then Exit Sub
            Dim xNew As XmlElement = CreateElementIn(m_Element.OwnerDocument, sName, m_Element.ParentNode)
            While m_Element.Attributes.Count > 0
                xNew.Attributes.Append(m_Element.Attributes(0))
            End While
            While m_Element.HasChildNodes
                xNew.AppendChild(m_Element.FirstChild)
            End While
            m_Element.ParentNode.ReplaceChild(xNew, m_Element)
            m_Element = xNew
        End Sub

        Public Overrides Function ToString() As String
            Return OuterXml
        End Function

        ' Walks the path from this element: names compared without regard to case, "#N" the N-th child.
        Private Function Find(sPath As String, bCreate As Boolean) As XmlElement
            Dim xNode As XmlElement = m_Element
            If xNode Is Nothing Then Return Nothing
            For Each sName As String In Split(sPath, "\")
                If Len(sName) = 0 Then Continue For
                Dim xNext As XmlElement
                If Left(sName, 1) = "#" AndAlso IsNumeric(Mid(sName, 2)) Then
                    Dim lChildren As List(Of XmlElement) = ChildElements(xNode)
                    Dim iIndex As Integer = CInt(Mid(sName, 2))
                    xNext = If(iIndex >= 1 AndAlso iIndex <= lChildren.Count, lChildren(iIndex - 1), Nothing)
                    If xNext Is Nothing Then Return Nothing
                Else
                    xNext = FindChild(xNode, sName)
                    If xNext Is Nothing Then
                        If Not bCreate Then Return Nothing
                        xNext = DirectCast(xNode.AppendChild(CreateElementIn(xNode.OwnerDocument, sName, xNode)), XmlElement)
                    End If
                End If
                xNode = xNext
            Next
            Return xNode
        End Function

        Private Shared Function FindChild(xParent As XmlElement, sName As String) As XmlElement
            For Each xChild As XmlElement In ChildElements(xParent)
                If String.Equals(xChild.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return xChild
            Next
            Return Nothing
        End Function

        Private Shared Function ChildElements(xParent As XmlElement) As List(Of XmlElement)
            Dim lResult As New List(Of XmlElement)
            If xParent Is Nothing Then Return lResult
            For Each xChild As XmlNode In xParent.ChildNodes
                If TypeOf xChild Is XmlElement Then lResult.Add(DirectCast(xChild, XmlElement))
            Next
            Return lResult
        End Function

        ' A prefixed name takes the namespace its prefix has where it is placed.
        Private Shared Function CreateElementIn(xDoc As XmlDocument, sName As String, xParent As XmlNode) As XmlElement
            If InStr(sName, ":") = 0 Then Return xDoc.CreateElement(sName)
            Dim sPrefix As String = Left(sName, InStr(sName, ":") - 1)
            Dim sNamespace As String = If(xParent Is Nothing, "", xParent.GetNamespaceOfPrefix(sPrefix))
            Return xDoc.CreateElement(sName, If(Len(sNamespace) > 0, sNamespace, "urn:" & sPrefix))
        End Function
    End Class

    ''' <summary>A packet named Values, also filled from "key=value" text.</summary>
    Public Class dbValues
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Values")
        End Sub

        Public Sub New(sValues As String)
            MyBase.New("Values", sValues)
        End Sub
    End Class

    ''' <summary>A command's outcome: its status, reason and description, and a packet.</summary>
    Public Class dbResult
        Public ReadOnly Status As String
        Public ReadOnly Reason As String = ""
        Public ReadOnly Description As String = ""
        Public ReadOnly Packet As dbPacket

        Public Sub New(sStatus As String, Optional oReason As Object = Nothing, Optional sDescription As String = "")
            Status = sStatus
            If TypeOf oReason Is dbPacket Then
                Packet = DirectCast(oReason, dbPacket)
            Else
                Reason = If(oReason Is Nothing, "", CStr(oReason))
                Packet = New dbPacket("Result")
            End If
            Description = sDescription
        End Sub

        Public Function Value(sPath As String, Optional oDefault As Object = "") As Object
            Return If(Packet Is Nothing, oDefault, Packet.Value(sPath, oDefault))
        End Function

        Public ReadOnly Property Success As Boolean
            Get
                Return UCase(Status) = "SUCCESS"
            End Get
        End Property

        Public ReadOnly Property Entities As Entities
            Get
                Return New Entities(Packet.SubPacket("Entities").XmlElement, Nothing)
            End Get
        End Property

        Public ReadOnly Property FirstEntity As dbPacket
            Get
                Return Packet.SubPacket("Entities\#1")
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim xResult As New dbPacket("dbResult")
            xResult.Attribute("Status") = Status
            If Len(Reason) > 0 Then xResult.Attribute("Reason") = Reason
            If Len(Description) > 0 Then xResult.Attribute("Description") = Description
            xResult.Append(Packet)
            Return xResult.OuterXml
        End Function
    End Class

End Namespace
