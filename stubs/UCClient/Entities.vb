' Stands in for the host program's library UCClient (which can't be had): the directory of
' entries, each keyed by its Id (d..., c..., p...).
Imports System.Collections
Imports System.Collections.Generic

Namespace UCClient

    Public Class Entities
        Implements IEnumerable(Of dbPacket)

        Private ReadOnly m_Root As dbPacket

        Public Sub New()
            m_Root = New dbPacket("Entities")
        End Sub

        Public Sub New(xElement As XmlElement, oOwner As Object)
            m_Root = If(xElement Is Nothing, New dbPacket("Entities"), New dbPacket(xElement))
        End Sub

        Public ReadOnly Property Packet As dbPacket
            Get
                Return m_Root
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Root.Count
            End Get
        End Property

        ''' <summary>The first entry whose field holds the value, or an invalid packet.</summary>
        Default Public ReadOnly Property Item(sField As String, sValue As String) As dbPacket
            Get
                For Each pEntry As dbPacket In m_Root.SubPackets
                    If CStr(pEntry.Value(sField)) = sValue Then Return pEntry
                Next
                Return New dbPacket(DirectCast(Nothing, XmlElement))
            End Get
        End Property

        ''' <summary>Adds a copy of the entry, in place of one with the same Id.</summary>
        Public Sub Add(pEntry As dbPacket)
            If Len(pEntry.Id) > 0 Then Remove(pEntry.Id)
            m_Root.Append(pEntry)
        End Sub

        Public Sub Remove(sId As String)
            For Each pEntry As dbPacket In m_Root.SubPackets
                If pEntry.Id = sId Then m_Root.XmlElement.RemoveChild(pEntry.XmlElement)
            Next
        End Sub

        Public Sub FastSort(sField As String, bAscending As Boolean)
            m_Root.Sort(sField, bAscending)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
            Return m_Root.SubPackets.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
