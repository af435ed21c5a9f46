' The tests share clsLogger's and clsConsumer's shared fields, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a conversion the way frmMain.cmdXRD_Click joins clsPairParser and clsXrdOutput, with the
''' rule files beside the test assembly standing for the program's start folder.
''' </summary>
Friend Module Conversion
    Public ReadOnly StartPath As String = AppDomain.CurrentDomain.BaseDirectory
    Public Const Note As String = "Please note that some elements from the input file might be ignored."

    Public Function NewFolder() As String
        Dim l_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(l_Folder)
        Return l_Folder
    End Function

    ''' <summary>
    ''' Writes a_Rcp as test.rcp into a_Folder (a new one when none is given), converts it and
    ''' returns the written test.rcp.xrd; a_Log gets what the window would show. a_Rules stands
    ''' for the start folder when given.
    ''' </summary>
    Public Function Convert(ByVal a_Rcp As String, Optional ByRef a_Log As String = "", _
                            Optional ByVal a_Folder As String = Nothing, _
                            Optional ByVal a_Rules As String = Nothing) As Xml.XmlDocument
        Dim l_File As String = IO.Path.Combine(If(a_Folder, NewFolder()), "test.rcp")
        Dim l_Xrd As New Xml.XmlDocument

        IO.File.WriteAllText(l_File, a_Rcp)
        Dim Log As New clsLogger
        Dim pp As New clsPairParser(If(a_Rules, StartPath))
        Dim ExpO As New clsXrdOutput(pp, If(a_Rules, StartPath))
        Log.LogMessage(Note)
        pp.ParseFile(l_File)
        ExpO.StartOutput(l_File & ".xrd")
        a_Log = Log.GetMessage()

        l_Xrd.Load(l_File & ".xrd")
        Return l_Xrd
    End Function

    ''' <summary>
    ''' The lines of a script, each ended by a line feed.
    ''' </summary>
    Public Function Lines(ByVal ParamArray a_Lines() As String) As String
        Return Join(a_Lines, vbLf) & vbLf
    End Function

    ''' <summary>
    ''' The text of every node that a_Path selects, joined by spaces.
    ''' </summary>
    Public Function Values(ByVal a_Xrd As Xml.XmlDocument, ByVal a_Path As String) As String
        Return Join(a_Xrd.SelectNodes(a_Path).Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).ToArray(), " ")
    End Function
End Module
