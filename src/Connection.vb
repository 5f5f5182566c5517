''' <summary>
''' Adds a public Created date field to everything inherited from UCClient.dbPacket.
''' </summary>
Public Class Connection
    Inherits UCClient.dbPacket
    Public Created As Date


End Class
