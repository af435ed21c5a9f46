''' <summary>
''' Collects logged lines, each ending in a newline, in one Shared string that every instance
''' appends to and reads.
''' </summary>
Public Class clsLogger
    Shared sMessage As String

    Public Sub New()
        ' Because the text is Shared, creating any instance clears it for all existing instances.
        sMessage = ""
    End Sub

    Public Sub LogMessage(ByVal a_Message As String)
        sMessage &= a_Message & ControlChars.NewLine
    End Sub

    Public Function GetMessage() As String
        Return sMessage
    End Function
End Class
