Imports System.Drawing.Imaging

Partial Public Class clsConsumer

    Private FontHeight As Integer()
    Private Fontwidth As String(,)
    ''' <summary>
    ''' Shared, so every clsConsumer instance reads the same input path.
    ''' </summary>
    Private Shared m_InputPath As String

End Class
