' Stands in for the host program's library UCClient (which can't be had): packets handed on one
' at a time, in order, on a thread of the queue's own.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace UCClient

    Public Class EventQueue
        Private ReadOnly m_Packets As New BlockingCollection(Of dbPacket)

        Public Event NextEvent(pEvent As dbPacket)

        Public Sub New(bPaused As Boolean)
            Dim tWorker As New Thread(AddressOf Work)
            tWorker.IsBackground = True
            tWorker.Start()
        End Sub

        Public Sub EnqueuePacket(pEvent As dbPacket)
            m_Packets.Add(pEvent)
        End Sub

        Private Sub Work()
            For Each pEvent As dbPacket In m_Packets.GetConsumingEnumerable()
                Try
                    RaiseEvent NextEvent(pEvent)
                Catch ex As Exception
                    Common.DealError(ex.Message & " @ EventQueue")
                End Try
            Next
        End Sub
    End Class

End Namespace
