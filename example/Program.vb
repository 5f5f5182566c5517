' The host's part and no more: creates Equipment, initializes it with a settings file, prints
' every EquipmentEvent, and turns each typed line into a call on Equipment.
' A line is a method or property name, then its arguments: a packet (XML, or key=value,key=value)
' or plain text. An XML argument runs to the end of the line. "quit" or the end of input ends it.
Imports System.Reflection

Module Program
    ''' <summary>
    ''' Declared WithEvents so that m_Equipment_EquipmentEvent receives the instance's events once
    ''' Main assigns it.
    ''' </summary>
    Private WithEvents m_Equipment As equBroadsoft2.Equipment
    ''' <summary>
    ''' Print locks on this object so that lines from the event handler and the input loop do not
    ''' interleave.
    ''' </summary>
    Private ReadOnly m_Output As New Object

    Sub Main(aArgs As String())
        ' With no argument, settings.xml is read from the executable's directory.
        Dim sSettings As String = If(aArgs.Length > 0, aArgs(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.xml"))
        m_Equipment = New equBroadsoft2.Equipment
        Print("Initialize", m_Equipment.Initialize(UCDatabase.StringToPacket(IO.File.ReadAllText(sSettings))))
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing OrElse Trim(sLine) = "quit" Then Exit Do
            If Len(Trim(sLine)) = 0 Then Continue Do
            Try
                Run(Trim(sLine))
            Catch ex As Exception
                ' GetBaseException unwraps the exception that Invoke wraps around a failing
                ' method, so the method's own message is printed.
                Print("Failed", ex.GetBaseException.Message)
            End Try
        Loop
    End Sub

    Private Sub Run(sLine As String)
        Dim lArgs As New List(Of String)
        Dim sRest As String = sLine
        Do While Len(sRest) > 0
            If Left(sRest, 1) = "<" Then lArgs.Add(sRest) : Exit Do
            ' A space is appended so the last word is also found. For example, "Monitor 101 x"
            ' gives "Monitor", "101" and "x".
            lArgs.Add(Left(sRest, InStr(sRest & " ", " ") - 1))
            sRest = Trim(Mid(sRest, InStr(sRest & " ", " ") + 1))
        Loop
        Dim sName As String = lArgs(0)
        lArgs.RemoveAt(0)

        ' Properties are tried before methods, ignoring case. With an argument the property is
        ' set, and then its value is printed.
        Dim oProperty As PropertyInfo = GetType(equBroadsoft2.Equipment).GetProperty(sName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If oProperty IsNot Nothing Then
            If lArgs.Count > 0 Then oProperty.SetValue(m_Equipment, Convert(lArgs(0), oProperty.PropertyType))
            Print(oProperty.Name, oProperty.GetValue(m_Equipment))
            Exit Sub
        End If
        Dim oMethod As MethodInfo = Nothing
        ' The first public method with a matching name and at least as many parameters as
        ' arguments wins. It must be static on any type in the assembly, or declared on Equipment
        ' itself.
        For Each oCandidate As MethodInfo In GetType(equBroadsoft2.Equipment).Assembly.GetTypes().SelectMany(Function(t) t.GetMethods())
            If String.Equals(oCandidate.Name, sName, StringComparison.OrdinalIgnoreCase) AndAlso oCandidate.GetParameters().Length >= lArgs.Count AndAlso
                (oCandidate.IsStatic OrElse oCandidate.DeclaringType Is GetType(equBroadsoft2.Equipment)) Then oMethod = oCandidate : Exit For
        Next
        If oMethod Is Nothing Then Print("Unknown", sName) : Exit Sub
        Dim aParameters As ParameterInfo() = oMethod.GetParameters()
        Dim aValues(aParameters.Length - 1) As Object
        For i As Integer = 0 To aParameters.Length - 1
            If i < lArgs.Count Then
                aValues(i) = Convert(lArgs(i), aParameters(i).ParameterType)
            Else
                ' A missing argument takes its optional default. Otherwise it is converted from
                ' empty text, which gives an empty packet, 0 or "".
                aValues(i) = If(aParameters(i).IsOptional, aParameters(i).DefaultValue, Convert("", aParameters(i).ParameterType))
            End If
        Next
        Print(oMethod.Name, oMethod.Invoke(If(oMethod.IsStatic, Nothing, m_Equipment), aValues))
    End Sub

    Private Function Convert(sText As String, tType As Type) As Object
        If tType Is GetType(dbPacket) Then
            Return If(Left(sText, 1) = "<", UCDatabase.StringToPacket(sText), New dbPacket("Packet", sText))
        End If
        ' Val reads only a leading number, so "12abc" gives 12 and "" gives 0.
        If tType Is GetType(Integer) Then Return CInt(Val(sText))
        Return sText
    End Function

    Private Sub Print(sWhat As String, oValue As Object)
        SyncLock m_Output
            Console.WriteLine(sWhat & ": " & If(oValue Is Nothing, "(nothing)", oValue.ToString))
        End SyncLock
    End Sub

    Private Sub m_Equipment_EquipmentEvent(Events As dbPacket) Handles m_Equipment.EquipmentEvent
        Print("Event", Events)
    End Sub
End Module
