Imports System.Drawing.Imaging

Partial Public Class clsConsumer

    Private FontHeight As Integer()
    Private Fontwidth As String(,)
    ''' <summary>
    ''' Shared, so every clsConsumer instance reads the same input path.
    ''' </summary>
    Private Shared m_InputPath As String

    Public Sub New(ByVal a_sPath As String)
        Dim l_Reader As New System.IO.StreamReader(a_sPath & "\fonts.ini")
        Dim l_Line As String
        Dim l_Word As String
        Dim l_Font As Integer
        Dim l_Code As Integer

        ReDim FontHeight(7)
        ReDim Fontwidth(7, 255)
        ' Blank lines and lines starting with "%" are skipped. Each other line is one font, in id
        ' order: its height, then the widths of character codes 0 to 255.
        l_Line = l_Reader.ReadLine
        Do Until l_Line Is Nothing
            If Not Trim(l_Line) = "" And Not Left(l_Line, 1) = "%" Then
                ConsumeWord(l_Line, l_Word)
                FontHeight(l_Font) = Val(l_Word)
                For l_Code = 0 To 255
                    ConsumeWord(l_Line, Fontwidth(l_Font, l_Code))
                Next l_Code
                l_Font = l_Font + 1
            End If
            l_Line = l_Reader.ReadLine
        Loop
        l_Reader.Close()
    End Sub

End Class
