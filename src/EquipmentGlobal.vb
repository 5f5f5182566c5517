''' <summary>
''' Gives the whole project one shared UCClient.dbPacket instance through ConfigTemp.
''' </summary>
Module EquipmentGlobal
    Public ConfigTemp As UCClient.dbPacket = New UCClient.dbPacket

End Module
