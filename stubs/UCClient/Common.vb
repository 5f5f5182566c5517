' Stands in for the host program's library UCClient (which can't be had): its shared helpers.
Imports System.Collections.Generic
Imports System.Text

Namespace UCClient

    Public Module Common
        Public Sub DealError(sText As String)
            Console.Error.WriteLine("Error: " & sText)
        End Sub

        Public Sub DiagnosticsOutput(sText As String, sText2 As String, sText3 As String, sText4 As String)
            Diagnostics.Trace.WriteLine(Trim(sText & " " & sText2 & " " & sText3 & " " & sText4))
        End Sub

        Public Function IsTrue(oValue As Object) As Boolean
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return False
            If TypeOf oValue Is Boolean Then Return CBool(oValue)
            Dim sValue As String = UCase(Trim(CStr(oValue)))
            If IsNumeric(sValue) Then Return Val(sValue) <> 0
            Return sValue = "TRUE" OrElse sValue = "YES" OrElse sValue = "ON" OrElse sValue = "Y"
        End Function

        ''' <summary>Nothing and "" read as false, like "0", "False", "No" and "Off".</summary>
        Public Function IsFalse(oValue As Object) As Boolean
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return True
            If TypeOf oValue Is Boolean Then Return Not CBool(oValue)
            Dim sValue As String = UCase(Trim(CStr(oValue)))
            If Len(sValue) = 0 Then Return True
            If IsNumeric(sValue) Then Return Val(sValue) = 0
            Return sValue = "FALSE" OrElse sValue = "NO" OrElse sValue = "OFF" OrElse sValue = "N"
        End Function

        Public Function GetGuid(bBraces As Boolean) As String
            Return Guid.NewGuid().ToString(If(bBraces, "B", "D"))
        End Function

        ''' <summary>The words of the text (letters and digits), joined by commas or spaces.</summary>
        Public Function WordsOnly(sText As String, bCommas As Boolean) As String
            Dim lWords As New List(Of String)
            Dim sWord As New StringBuilder
            For Each chText As System.Char In sText & " "
                If System.Char.IsLetterOrDigit(chText) Then
                    sWord.Append(chText)
                ElseIf sWord.Length > 0 Then
                    lWords.Add(sWord.ToString)
                    sWord.Clear()
                End If
            Next
            Return String.Join(If(bCommas, ",", " "), lWords)
        End Function

        Public Function RemoveBrackets(sText As String) As String
            For Each cBracket As System.Char In "()[]{}<>"
                sText = Replace(sText, cBracket, "")
            Next
            Return sText
        End Function

        Public Function Proper(sText As String, bEachWord As Boolean) As String
            If bEachWord Then Return StrConv(LCase(sText), VbStrConv.ProperCase)
            Return UCase(Left(sText, 1)) & LCase(Mid(sText, 2))
        End Function

        ''' <summary>Encodes a stored text, as the password; DecodeText reverses it.</summary>
        Public Function EncodeText(sText As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(sText))
        End Function

        Public Function DecodeText(sText As String) As String
            Return Encoding.UTF8.GetString(Convert.FromBase64String(sText))
        End Function
    End Module

    Public Module UCDatabase
        ''' <summary>The packet of an XML text; an invalid one when the text is not XML.</summary>
        Public Function StringToPacket(sText As String) As dbPacket
            Dim xDoc As New XmlDocument
            Try
                xDoc.LoadXml(sText)
            Catch ex As XmlException
                Return New dbPacket(DirectCast(Nothing, XmlElement))
            End Try
            Return New dbPacket(xDoc.DocumentElement)
        End Function
    End Module

End Namespace
