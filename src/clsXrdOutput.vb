''' <summary>
''' Turns the input held by a clsPairParser into an indented XML file, driven by rule rows loaded
''' from xrdmodel.ini in the given directory. Each line of that file becomes a row of words; the
''' first word is a keyword, and the rows under a plain keyword row, up to the next one, form its
''' program. StartOutput starts at the rule named "root": ProcessKeyword picks a handler by the
''' keyword's prefix, ProcessActionKeyword picks one by the action word in position 1, and
''' ExecuteProgram walks program rows, so rules nest through mutual recursion. Every value written
''' is asked of the parser, so input is parsed before StartOutput is called.
''' </summary>
Public Class clsXrdOutput

    ''' <summary>
    ''' Kind of a rule word, chosen by GetActionByKeyword from its first one or two characters.
    ''' </summary>
    Private Enum eKeywordAction
        Keyword = 1
        Attribute
        Element
        Multi
        Command
        Literal
    End Enum

    ''' <summary>
    ''' Word positions within a rule row. Positions 2 and up mean different things depending on the
    ''' action word in position 1, which is why several names share a value: a bool row reads its
    ''' default from 2 and its modifier from 3, while a twoval row has an alternate at 3 and its
    ''' modifier at 4.
    ''' </summary>
    Private Enum DefStringIndex
        Keyword = 0
        ProgramAction = 1
        XmlString = 2
        BoolDefault = 2
        BoolModifier = 3
        TwoValDefault = 2
        TwoValAlternate = 3
        TwoValModifier = 4
        RepeatTag = 2
        RepeatVal = 3
    End Enum

    ''' <summary>
    ''' Holds the parsed input; every value, type and presence check is asked of it.
    ''' </summary>
    Private m_Pp As clsPairParser
    ''' <summary>
    ''' Rule table: the first index is the word position 0 to 7 and the second is the row, so a row
    ''' holds at most eight words. LoadDefs grows the second dimension one row at a time.
    ''' </summary>
    Private m_sDefs(7, 0) As String
    ''' <summary>
    ''' Number of loaded rows; ExecuteProgram and GetNameByKeyword stop at it.
    ''' </summary>
    Private m_cDefs As Integer
    Private m_XmlFile As System.Xml.XmlTextWriter
    Private m_Consumer As clsConsumer
    Private m_Logger As clsLogger

    ''' <summary>
    ''' The rule file is read here, so a missing xrdmodel.ini makes construction fail rather than
    ''' output.
    ''' </summary>
    Public Sub New(ByRef a_Pair As clsPairParser, ByVal a_sPath As String)
        m_Pp = a_Pair
        m_Consumer = New clsConsumer(a_sPath)
        m_Logger = New clsLogger()
        LoadDefs(a_sPath)
    End Sub

    Public Function StartOutput(ByVal a_FileName As String)
        ' Passing Nothing as the encoding gives UTF-8 output.
        m_XmlFile = New System.Xml.XmlTextWriter(a_FileName, Nothing)
        m_XmlFile.Formatting = Xml.Formatting.Indented
        m_XmlFile.Indentation = 4

        ' Output always begins at the rule named "root". The file is closed even when a rule fails.
        Try
            ProcessKeyword("root")
        Finally
            m_XmlFile.Close()
        End Try

    End Function

    ''' <summary>
    ''' An Element word loses its leading "+" and is classified again, so "+name" runs the rule
    ''' "name". Command and Literal words do nothing here; only ExecuteProgram handles them.
    ''' </summary>
    Private Function ProcessKeyword(ByVal a_Word As String)
        Select Case GetActionByKeyword(a_Word)
            Case eKeywordAction.Keyword : ProcessActionKeyword(a_Word)
            Case eKeywordAction.Multi : MultiProcessActionKeyword(a_Word)
            Case eKeywordAction.Attribute : ProcessAttribute(a_Word)
            Case eKeywordAction.Element : ProcessKeyword(Mid(a_Word, 2))
        End Select
    End Function

    ''' <summary>
    ''' Writes an attribute on the element currently open, so a "-" row has to come before any child
    ''' content of that element, which XmlTextWriter rejects afterward. The value is looked up with
    ''' the subtype removed, but the name comes from the rule row whose keyword is the word with
    ''' only the "-" removed.
    ''' </summary>
    Private Function ProcessAttribute(ByVal a_Word As String)
        Dim Attrname As String
        Dim AttrVal As String

        AttrVal = m_Pp.GetKeywordValue(m_Consumer.RemoveSubtype(Mid(a_Word, 2)))
        Attrname = GetNameByKeyword(Mid(a_Word, 2))
        m_XmlFile.WriteAttributeString(Attrname, AttrVal)
    End Function

    ''' <summary>
    ''' Runs the rule once per pass for as long as the parser reports more of the keyword; the loop
    ''' ends only when the rule's processing changes that answer, as the element and nothing actions
    ''' do through EndElement calling m_Pp.Remove.
    ''' </summary>
    Private Function MultiProcessActionKeyword(ByVal a_Word As String)
        While (m_Pp.ThereAreMore(m_Consumer.RemoveSubtype(Mid(a_Word, 3))) <> 0)
            ProcessActionKeyword(Mid(a_Word, 3))
        End While
    End Function

    ''' <summary>
    ''' Returns the index of the first matching row, so a duplicate keyword later in the file is
    ''' never reached.
    ''' </summary>
    Private Function FindProgram(ByVal a_Keyword) As Integer
        Dim DefIndex As Integer
        Try
            ' An unknown keyword runs the index past the array, and the resulting exception is
            ' turned into the message below.
            While (a_Keyword <> m_sDefs(DefStringIndex.Keyword, DefIndex))
                DefIndex = DefIndex + 1
            End While
        Catch Ex As Exception
            Throw New Exception("Keyword " & a_Keyword & " not found in xrdmodel.ini.")
        End Try

        FindProgram = DefIndex
    End Function

    ''' <summary>
    ''' Runs the rule row for a_Word according to its action word; an unknown action writes nothing.
    ''' The return value is always 1.
    ''' </summary>
    Private Function ProcessActionKeyword(ByVal a_Word As String) As Integer
        Dim DefIndex As Integer

        DefIndex = FindProgram(a_Word)

        Select Case m_sDefs(DefStringIndex.ProgramAction, DefIndex)
            ' onlytag opens and closes its element without asking the parser or calling Remove,
            ' whereas nothing calls FindType, ignores its result and removes on close.
            Case "onlytag" : AddElement(m_sDefs(DefStringIndex.XmlString, DefIndex)) : ExecuteProgram(DefIndex) : EndElement(False)
            Case "nothing" : m_Pp.FindType(m_Consumer.RemoveSubtype(a_Word)) : AddElement(m_sDefs(DefStringIndex.XmlString, DefIndex)) : ExecuteProgram(DefIndex) : EndElement(True)
            Case "element"
                ' When FindType fails, element writes nothing at all, not even its program's
                ' output; the miss is only logged.
                If m_Pp.FindType(m_Consumer.RemoveSubtype(a_Word)) Then
                    AddElement(m_sDefs(DefStringIndex.XmlString, DefIndex))
                    If (m_Pp.GetKeywordValueType(m_Consumer.RemoveSubtype(a_Word)) <> "none") Then OutputElementValue(a_Word)
                    ExecuteProgram(DefIndex) : EndElement(True)
                Else
                    m_Logger.LogMessage("Keyword " & a_Word & " not found in input file.")
                End If
            ' The value and text actions read their default from position 2 and their input
            ' keyword from position 3.
            Case "bool" : OutputBool(a_Word, m_sDefs(DefStringIndex.BoolDefault, DefIndex), m_sDefs(DefStringIndex.BoolModifier, DefIndex))
            Case "value" : OutputValue(a_Word, m_sDefs(DefStringIndex.TwoValDefault, DefIndex), m_sDefs(DefStringIndex.TwoValAlternate, DefIndex))
            Case "text" : OutputText(a_Word, m_sDefs(DefStringIndex.BoolDefault, DefIndex), m_sDefs(DefStringIndex.BoolModifier, DefIndex))
            Case "twoval" : OutputTwoVal(a_Word, m_sDefs(DefStringIndex.TwoValDefault, DefIndex), m_sDefs(DefStringIndex.TwoValAlternate, DefIndex), m_sDefs(DefStringIndex.TwoValModifier, DefIndex))
            Case "program" : ExecuteProgram(DefIndex)
            Case "repeat" : OutputRepeat(a_Word, m_sDefs(DefStringIndex.RepeatTag, DefIndex), m_sDefs(DefStringIndex.RepeatVal, DefIndex))
        End Select

        ProcessActionKeyword = 1

    End Function

    ''' <summary>
    ''' Writes the pair a_Tag and a_Val as many times as Val gives for the word's input value: "3"
    ''' writes three identical elements, and a non-numeric or missing value writes none. Unlike the
    ''' other handlers, this lookup keeps the subtype.
    ''' </summary>
    Private Function OutputRepeat(ByVal a_Word As String, ByVal a_Tag As String, ByVal a_Val As String)
        Dim cRepeat As Integer
        Dim iRepeat As Integer
        cRepeat = Val(m_Pp.GetKeywordValue(a_Word))

        For iRepeat = 1 To cRepeat
            m_XmlFile.WriteElementString(a_Tag, a_Val)
        Next

    End Function

    ''' <summary>
    ''' Runs one command row and returns True only when #ifexist ran a sub-program, which tells
    ''' ExecuteProgram to stop the current program.
    ''' </summary>
    Private Function ProcessCommand(ByVal a_LineNo As Integer) As Boolean
        ' Static, so the value chosen by #if rows persists across calls on this instance until
        ' another #if matches. For rows "#if \ none", "#if BOLD yes", "#set STYLE", STYLE gets yes
        ' when ThereAreMore reports BOLD and none otherwise.
        Static sSetValue As String
        Dim sCommand As String
        Dim bSkip As Boolean
        sCommand = m_sDefs(DefStringIndex.Keyword, a_LineNo)
        bSkip = False
        Select Case sCommand
            Case "#if"
                If m_sDefs(DefStringIndex.ProgramAction, a_LineNo) = "\" Then
                    sSetValue = m_sDefs(DefStringIndex.XmlString, a_LineNo)
                ElseIf (m_Pp.ThereAreMore(m_sDefs(DefStringIndex.ProgramAction, a_LineNo)) <> 0) Then
                    sSetValue = m_sDefs(DefStringIndex.XmlString, a_LineNo)
                End If
            Case "#set" : m_XmlFile.WriteElementString(m_sDefs(DefStringIndex.ProgramAction, a_LineNo), sSetValue)
            Case "#paus" : MsgBox("paus")
            Case "#ifexist"
                If (m_Pp.ThereAreMore(m_sDefs(DefStringIndex.ProgramAction, a_LineNo)) <> 0) Then
                    ' The sub-program belongs to the rule named in position 2, looked up by
                    ' FindProgram, so that name has to exist in the rules.
                    ExecuteProgram(FindProgram(m_sDefs(DefStringIndex.XmlString, a_LineNo)))
                    bSkip = True
                End If
            ' The file name is the parser's value for the keyword undefstring.
            Case "#bitmap" : OutputBitmapSection(m_Pp.GetKeywordValue("undefstring"))
        End Select

        ProcessCommand = bSkip

    End Function

    Private Function OutputBitmapSection(ByVal a_FileName As String)
        Dim iBitmap As System.Drawing.Image
        Dim cColors As Integer
        Dim Bitdepth As Integer

        ' The first two lines drop the last and first characters, so a quoted "logo.bmp" becomes
        ' logo.bmp, which is then appended directly to m_Consumer.GetPath.
        a_FileName = Left(a_FileName, Len(a_FileName) - 1)
        a_FileName = Mid(a_FileName, 2)
        iBitmap = System.Drawing.Image.FromFile(m_Consumer.GetPath & a_FileName)
        m_XmlFile.WriteElementString("WIDTH", iBitmap.Width)
        m_XmlFile.WriteElementString("HEIGHT", iBitmap.Height)

        ' A palette of 256 entries gives 8 and one of 16 gives 4. An image with no palette, such
        ' as a true-color one, gives the bits of its pixel format.
        cColors = iBitmap.Palette.Entries.GetLength(0)

        If cColors > 0 Then Bitdepth = Math.Log(cColors, 2) Else Bitdepth = System.Drawing.Image.GetPixelFormatSize(iBitmap.PixelFormat)
        m_XmlFile.WriteElementString("BIT_DEPTH", Bitdepth)
        ' Image.FromFile keeps the file open until the image is disposed.
        iBitmap.Dispose()

    End Function


    ''' <summary>
    ''' Closes the innermost open element; only onlytag passes False, so every other element rule
    ''' calls m_Pp.Remove on the way out.
    ''' </summary>
    Private Function EndElement(Optional ByVal a_Remove As Boolean = True)
        If a_Remove Then m_Pp.Remove()
        m_XmlFile.WriteEndElement()
    End Function

    ''' <summary>
    ''' Writes the keyword's value inside the element just opened: coords values become child
    ''' elements, and any other type becomes escaped text content.
    ''' </summary>
    Private Function OutputElementValue(ByVal a_Word As String)
        a_Word = m_Consumer.RemoveSubtype(a_Word)
        Dim iKoord As Integer
        Dim Modifier As String
        Dim sKoord() As String
        Dim Vtyp As String = m_Pp.GetKeywordValueType(a_Word)

        Modifier = m_Pp.GetKeywordValue(a_Word)
        Select Case Vtyp
            Case "coords"
                ' Position 4 of the chopped string holds the number of coordinates. A count of 2
                ' gives X and Y; any other count uses LEFT, TOP, WIDTH and HEIGHT in order, so 4
                ' writes all four and 3 stops after WIDTH.
                sKoord = m_Consumer.ChopATString(Modifier)
                For iKoord = 0 To Val(sKoord(4)) - 1
                    Select Case iKoord
                        Case 0 : If Val(sKoord(4)) = 2 Then m_XmlFile.WriteElementString("X", sKoord(iKoord)) Else m_XmlFile.WriteElementString("LEFT", sKoord(iKoord))
                        Case 1 : If Val(sKoord(4)) = 2 Then m_XmlFile.WriteElementString("Y", sKoord(iKoord)) Else m_XmlFile.WriteElementString("TOP", sKoord(iKoord))
                        Case 2 : m_XmlFile.WriteElementString("WIDTH", sKoord(iKoord))
                        Case 3 : m_XmlFile.WriteElementString("HEIGHT", sKoord(iKoord))
                    End Select
                Next
            Case Else
                m_XmlFile.WriteString(Modifier)

        End Select

    End Function

    ''' <summary>
    ''' Starts from a_Default, where only the exact text "false" gives False, and flips it when the
    ''' lowered value of the keyword a_Modifier equals a_Modifier: default true, modifier disabled
    ''' and value Disabled give False. Only the value is lowered, so a modifier with capitals never
    ''' matches. The element text is True or False.
    ''' </summary>
    Private Function OutputBool(ByVal a_Word As String, ByVal a_Default As String, ByVal a_Modifier As String)
        Dim bVal As Boolean = True
        Dim sStrVal As String

        If a_Default = "false" Then bVal = False

        sStrVal = m_Pp.GetKeywordValue(a_Modifier)

        If LCase(sStrVal) = a_Modifier Then bVal = Not bVal
        m_XmlFile.WriteElementString(UCase(a_Word), bVal.ToString())
    End Function

    ''' <summary>
    ''' Same test as OutputBool, but it picks between two strings: a_Alternate when the modifier
    ''' keyword's lowered value equals a_Modifier, else a_Default.
    ''' </summary>
    Private Function OutputTwoVal(ByVal a_word As String, ByVal a_Default As String, ByVal a_Alternate As String, ByVal a_Modifier As String)
        Dim sVal As String

        sVal = m_Pp.GetKeywordValue(a_Modifier)

        If LCase(sVal) = a_Modifier Then
            sVal = a_Alternate
        Else
            sVal = a_Default
        End If
        m_XmlFile.WriteElementString(UCase(a_word), sVal)
    End Function

    ''' <summary>
    ''' Nests the value in a child element named TEXT inside an element named after a_XrdName in
    ''' upper case.
    ''' </summary>
    Private Function OutputText(ByVal a_XrdName As String, ByVal a_Default As String, ByVal a_InputKeyword As String)
        m_XmlFile.WriteStartElement(UCase(a_XrdName))
        OutputValue("text", a_Default, a_InputKeyword)
        m_XmlFile.WriteEndElement()
    End Function

    Private Function OutputValue(ByVal a_XrdName As String, ByVal a_Default As String, ByVal a_InputKeyword As String)
        Dim sVal As String

        sVal = m_Pp.GetKeywordValue(a_InputKeyword)

        ' A missing value and an empty one both compare equal to Nothing here, so either falls
        ' back to a_Default.
        If sVal = Nothing Then sVal = a_Default
        ' Only quoted values are escaped, and HandleCharEscape rewrites sVal in place through
        ' ByRef.
        If Left(sVal, 1) = Chr(34) Then HandleCharEscape(sVal)

        m_XmlFile.WriteElementString(UCase(a_XrdName), sVal)
    End Function

    ''' <summary>
    ''' Scans from position 2 to the second-to-last character, skipping the enclosing quotes. Where
    ''' a backslash is followed by three digits, the backslash and the first digit are replaced by
    ''' \x, so "a\123" becomes "a\x23". Len is evaluated on each pass because the text changes.
    ''' </summary>
    Private Function HandleCharEscape(ByRef a_Text As String)
        Dim iPos As Integer

        iPos = 2
        While iPos < Len(a_Text)
            If (Mid(a_Text, iPos, 1) = "\") AndAlso IsNumeric(Mid(a_Text, iPos + 1, 3)) Then
                a_Text = Mid(a_Text, 1, iPos - 1) & "\x" & Mid(a_Text, iPos + 2)
            End If
            iPos = iPos + 1
        End While
    End Function

    ''' <summary>
    ''' a_LineNo is the rule's own row; its program is the rows after it, up to the next plain
    ''' keyword row, the end of the table or an #ifexist that fires. For rows "FORM ...", "-id",
    ''' "++BUTTON", "LABEL ...", the program of FORM is -id and ++BUTTON.
    ''' </summary>
    Private Function ExecuteProgram(ByVal a_LineNo As Integer)
        Dim KeyAction As eKeywordAction

        a_LineNo = a_LineNo + 1
        KeyAction = GetActionByKeyword(m_sDefs(DefStringIndex.Keyword, a_LineNo))

        While KeyAction <> eKeywordAction.Keyword
            Select Case KeyAction
                Case eKeywordAction.Command
                    If ProcessCommand(a_LineNo) Then Exit While

                Case eKeywordAction.Literal
                    ' A literal row writes an element named by its keyword without the "*", in
                    ' upper case, with position 1 as its text: "*version 2" writes VERSION with
                    ' text 2.
                    m_XmlFile.WriteElementString(UCase(Mid(m_sDefs(DefStringIndex.Keyword, a_LineNo), 2)), m_sDefs(DefStringIndex.ProgramAction, a_LineNo))
                Case Else
                    ProcessKeyword(m_sDefs(DefStringIndex.Keyword, a_LineNo))
            End Select

            a_LineNo = a_LineNo + 1
            ' Checked before the next row is read, so a program that runs to the last row ends
            ' without indexing past the table.
            If a_LineNo = m_cDefs Then Exit While
            KeyAction = GetActionByKeyword(m_sDefs(DefStringIndex.Keyword, a_LineNo))
        End While
    End Function

    Private Function AddElement(ByVal a_ElementName As String)
        m_XmlFile.WriteStartElement(a_ElementName)
    End Function

    Private Function GetActionByKeyword(ByVal a_Keyword As String) As eKeywordAction
        ' The "++" test has to come before the "+" test, or Multi words would be read as Element.
        If Left(a_Keyword, 2) = "++" Then
            GetActionByKeyword = eKeywordAction.Multi
        ElseIf Left(a_Keyword, 1) = "+" Then
            GetActionByKeyword = eKeywordAction.Element
        ElseIf Left(a_Keyword, 1) = "-" Then
            GetActionByKeyword = eKeywordAction.Attribute
        ElseIf Left(a_Keyword, 1) = "#" Then
            GetActionByKeyword = eKeywordAction.Command
        ElseIf Left(a_Keyword, 1) = "*" Then
            GetActionByKeyword = eKeywordAction.Literal
        Else
            GetActionByKeyword = eKeywordAction.Keyword
        End If

    End Function

    ''' <summary>
    ''' Unlike FindProgram, this search is bounded by m_cDefs; on a miss it logs and returns Nothing
    ''' as the name.
    ''' </summary>
    Private Function GetNameByKeyword(ByVal a_Keyword As String) As String
        Dim DefIndex As Integer

        While (DefIndex < m_cDefs) AndAlso (m_sDefs(DefStringIndex.Keyword, DefIndex) <> a_Keyword)
            DefIndex = DefIndex + 1
        End While

        If (DefIndex < m_cDefs) AndAlso (m_sDefs(DefStringIndex.Keyword, DefIndex) = a_Keyword) Then
            GetNameByKeyword = m_sDefs(DefStringIndex.XmlString, DefIndex)
        Else
            m_Logger.LogMessage("Error: Unknown keyword (in function GetNameByKeyword())" & a_Keyword)
        End If
    End Function

    ''' <summary>
    ''' Each line that is neither blank nor starting with % becomes one row, split into words by
    ''' ConsumeWord; a line can hold at most eight words.
    ''' </summary>
    Private Function LoadDefs(ByVal a_sPath As String)
        Dim sr As New System.IO.StreamReader(a_sPath & "\xrdmodel.ini")
        Dim sLine As String
        Dim sWord As String
        Dim cWords As Integer
        Dim cDefs As Integer

        ' The rule file is closed even when a line cannot be loaded.
        Try
            sLine = sr.ReadLine

            While Not sLine Is Nothing

                If Not ((Trim(sLine) = "") Or _
                        (Left(sLine, 1) = "%")) Then

                    ' Preserve can only grow the last dimension, which is why rows run along the
                    ' second index.
                    ReDim Preserve m_sDefs(7, cDefs)

                    cWords = 0

                    While Len(sLine) > 0

                        Call ConsumeWord(sLine, sWord)
                        m_sDefs(cWords, cDefs) = sWord
                        cWords = cWords + 1
                    End While

                    cDefs = cDefs + 1
                End If

                sLine = sr.ReadLine
            End While
        Finally
            sr.Close()
        End Try
        m_cDefs = cDefs
    End Function

    ''' <summary>
    ''' Takes the first word off a_Line and returns 1, or returns 0 with an empty word for an empty
    ''' line. A word that starts with a double quote runs to the next double quote, quotes kept, so
    ''' the spaces inside it stay: for "Hello world" 12, the word is the quoted text and the line
    ''' becomes 12.
    ''' </summary>
    Private Function ConsumeWord(ByRef a_Line As String, ByRef a_Word As String) As Integer
        Dim iPos As Integer

        If a_Line <> "" Then
            ' If there is no space, iPos ends at Len + 1, so the whole line becomes the word.
            For iPos = 1 To Len(a_Line)
                If Mid(a_Line, iPos, 1) = " " Then Exit For
            Next
            If Left(a_Line, 1) = Chr(34) Then iPos = InStr(2, a_Line, Chr(34))
            a_Word = Trim(Mid(a_Line, 1, iPos))
            a_Line = Trim(Mid(a_Line, iPos + 1))
            ConsumeWord = 1
        Else
            ConsumeWord = 0
            a_Word = ""
        End If
    End Function
End Class
