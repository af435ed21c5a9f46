' Parses a text description into a flat list of key/value entries, driven by a keyword table
' loaded from pairs.ini, and lets a caller walk that list object by object. ParseFile splits each
' line into words and strips comments, while ActOn and Store append entries to m_Store. Three
' passes then rewrite the whole store: symbolic IDs are resolved, AT coordinates are computed and
' continued strings are joined. A caller uses FindType to push a cursor onto m_FindLineNo at the
' next matching entry, reads values with GetKeywordValue, and calls Remove to blank the entries
' and pop the cursor, so the next FindType for the same type moves on.
Imports System.IO
Public Class clsPairParser
    ''' <summary>
    ''' Rectangle of the last AT processed; Calculate substitutes its fields for prevleft, prevtop,
    ''' prevwidth, prevheight, prevright and prevbottom.
    ''' </summary>
    Structure StructPrevious
        Public Top As Integer
        Public Left As Integer
        Public Right As Integer
        Public Bottom As Integer
        Public Width As Integer
        Public Height As Integer
    End Structure

    ''' <summary>
    ''' Keyword table from pairs.ini: row 0 is the keyword, 1 the value type, 2 the action and 3 the
    ''' delete-to subtype, with 201 rows, one per non-comment line.
    ''' </summary>
    Dim m_Pairs(3, 200) As String
    ''' <summary>
    ''' Parsed entries, with row 0 the key and row 1 the value. m_cStore is the next free index and
    ''' starts at 1, so index 0 stays empty and ThereAreMore can use 0 to mean not found.
    ''' </summary>
    Dim m_Store(1, 1) As String
    Dim m_cStore As Integer = 1
    Dim m_cLinenumber As Integer
    Dim m_Logger As clsLogger
    ''' <summary>
    ''' ID names in row 0 and their numbers in row 1, filled from #include files and by
    ''' HandleIDTags; m_cIdList counts them.
    ''' </summary>
    Dim m_IdList(1, 0) As String
    Dim m_cIdList As Integer
    ''' <summary>
    ''' Cursor stack of store positions. Element 0 stays 0 and m_FindStackCount is the top; FindType
    ''' pushes, and FindType on a miss or Remove pops.
    ''' </summary>
    Dim m_FindLineNo() As Integer
    Dim m_FindStackCount As Integer
    Dim m_Consumer As clsConsumer

    ''' <summary>
    ''' The keyword table must be loaded before any file is parsed; the cursor stack starts with one
    ''' element at position 0.
    ''' </summary>
    Sub New(ByVal a_sPath As String)
        InitLang(a_sPath)
        m_Logger = New clsLogger()
        m_Consumer = New clsConsumer(a_sPath)
        ReDim m_FindLineNo(0)
    End Sub

    ''' <summary>
    ''' Each line is consumed word by word through NextWord and ActOn until nothing is left, then
    ''' the post-passes run over the whole store.
    ''' </summary>
    Function ParseFile(ByVal a_FileName As String)
        Dim sr As StreamReader = New StreamReader(a_FileName)
        Dim ln, cmd As String
        Dim i As Integer

        m_cLinenumber = 0
        m_Consumer.StorePath(a_FileName)
        ln = sr.ReadLine
        Do Until ln Is Nothing
            m_cLinenumber = m_cLinenumber + 1
            ln = TrimString(ln)
            Do While Len(ln) > 0

                If Left(ln, 2) = "/*" Then
                    i = InStr(ln, "*/", CompareMethod.Text)
                    Do While i < 1 And Not sr.EndOfStream
                        ln = TrimString(sr.ReadLine)
                        i = InStr(ln, "*/", CompareMethod.Text)
                    Loop
                    ' A comment left open at the end of the file takes the rest of it.
                    If i < 1 Then ln = "" Else ln = Mid(ln, i + 2)
                End If

                ' A line comment drops the rest of the text and replaces it with the next file
                ' line; at end of file ReadLine gives Nothing, which TrimString turns into an
                ' empty string, ending both loops.
                Do Until Left(ln, 2) <> "//"
                    ln = TrimString(sr.ReadLine)
                Loop
                If NextWord(ln, cmd) Then
                    ActOn(cmd, ln)
                End If
            Loop
            ln = sr.ReadLine
        Loop
        sr.Close()
        HandleIDTags()
        NewHandleATTags()
        HandleLongStrings()

    End Function

    ''' <summary>
    ''' Returns 1 with the new top cursor at the found index, or undoes the push and returns 0.
    ''' Because the scan includes its starting entry, a found entry is found again until Remove
    ''' blanks it.
    ''' </summary>
    Function FindType(ByVal a_Type As String) As Integer
        Dim Found As Integer = 0
        m_FindStackCount = m_FindStackCount + 1
        ReDim Preserve m_FindLineNo(m_FindStackCount)
        ' The parent's position is copied first because ThereAreMore reads the top cursor as its
        ' starting point.
        m_FindLineNo(m_FindStackCount) = m_FindLineNo(m_FindStackCount - 1)
        m_FindLineNo(m_FindStackCount) = ThereAreMore(a_Type)
        If m_FindLineNo(m_FindStackCount) = 0 Then
            m_FindStackCount = m_FindStackCount - 1
        Else
            Found = 1
        End If
        Return Found
    End Function

    ''' <summary>
    ''' Scans from the top cursor for a key equal to a_Type, which must be lower case, and returns
    ''' its index or 0. The delete-to subtype of a_Type sets the bounds: unless it is end, a
    ''' begin/end block that closes during the scan ends it, and for newobject or undefstring the
    ''' next object entry other than the start ends it too.
    ''' </summary>
    Function ThereAreMore(ByVal a_Type As String) As Integer
        Dim Level As Integer
        Dim IgnoreEnd As Boolean = False
        Dim IgnoreNewobject As Boolean = True
        Dim i As Integer
        Dim Dlt As String
        Dim w As String
        Dim Found As Integer = 0

        i = m_FindLineNo(m_FindStackCount)
        Dlt = m_Consumer.KeepSubtype(GetDeleteTo(a_Type))
        IgnoreEnd = (Dlt = "end")
        IgnoreNewobject = Not (Dlt = "newobject" Or Dlt = "undefstring")

        Do While i < m_cStore
            w = LCase(m_Store(0, i))
            If w = a_Type Then
                Found = i
                Exit Do
            ElseIf w = "end" And Not IgnoreEnd Then
                ' Example: begin raises Level to 1, its end drops it to 0 and the search stops; an
                ' end met before any begin only takes Level to -1.
                Level = Level - 1
                If Level = 0 Then Exit Do
            ElseIf w = "begin" Then
                Level = Level + 1
            ElseIf LCase(m_Store(1, i)) = "newobject" And Not IgnoreNewobject And Not m_FindLineNo(m_FindStackCount) = i Then
                Exit Do
            End If
            i = i + 1
        Loop
        Return Found
    End Function

    ''' <summary>
    ''' Blanks the item at the top cursor and pops the cursor. The delete-to subtype, filtered by
    ''' the consumer, sets the extent: undefstring or number blank one entry, none blanks nothing,
    ''' and any other value blanks forward up to an entry whose value equals it.
    ''' </summary>
    Function Remove()
        Dim ln As Integer = m_FindLineNo(m_FindStackCount)
        Dim lnStart As Integer = ln
        Dim Dlt As String = m_Consumer.RemoveSubtype(GetDeleteTo(m_Store(0, ln)))

        If Dlt = "undefstring" Or Dlt = "number" Then
            m_Store(0, ln) = ""
            m_Store(1, ln) = ""
            m_FindStackCount = m_FindStackCount - 1
        Else
            If Not Dlt = "none" Then
                ' The lnStart test forces the first entry to be blanked even when its own value
                ' matches, since an object line's value is newobject.
                Do While (Not LCase(m_Store(1, ln)) = Dlt And ln < m_cStore) Or ln = lnStart
                    ' For newobject the run also stops at an entry whose value is end, leaving
                    ' that entry in place.
                    If Dlt = "newobject" Then
                        If LCase(m_Store(1, ln)) = "end" Then
                            Exit Do
                        End If
                    End If
                    m_Store(0, ln) = ""
                    m_Store(1, ln) = ""
                    ln = ln + 1
                Loop

                ' For end, the closing entry is blanked as well.
                If Dlt = "end" Then
                    m_Store(0, ln) = ""
                    m_Store(1, ln) = ""
                End If
                m_Store(0, m_FindLineNo(m_FindStackCount)) = ""
                m_Store(1, m_FindLineNo(m_FindStackCount)) = ""
            End If
            m_FindStackCount = m_FindStackCount - 1
        End If

    End Function

    ''' <summary>
    ''' Returns the value type column of pairs.ini for a_Word, or Nothing if the word is not in the
    ''' table.
    ''' </summary>
    Function GetKeywordValueType(ByVal a_Word As String) As String
        Dim w As String
        Dim Act As String = "none"
        IsKeyWord(a_Word, w, Act)
        Return w
    End Function

    ''' <summary>
    ''' Searches from the top cursor for the first entry keyed a_Word, in lower case, and returns
    ''' its value or Nothing. The search stops at the next object entry, so only the current
    ''' object's values are seen.
    ''' </summary>
    Function GetKeywordValue(ByVal a_Word As String) As String
        Dim ln As Integer = m_FindLineNo(m_FindStackCount)
        Dim Action As String
        Dim w As String

        If Not LCase(m_Store(0, ln)) = a_Word Then
            IsKeyWord(m_Store(0, ln), w, Action)
            Do Until (LCase(m_Store(0, ln)) = a_Word) Or ln >= m_cStore
                ln = ln + 1
                If m_Store(1, ln) = "newobject" Then Exit Do
            Loop
        End If
        If LCase(m_Store(0, ln)) = a_Word Then
            GetKeywordValue = m_Store(1, ln)
        End If

    End Function

    ''' <summary>
    ''' a_Word must be in column 0 of the table. An empty delete-to column defaults to newobject for
    ''' object keywords and to none for the rest.
    ''' </summary>
    Private Function GetDeleteTo(ByVal a_Word As String) As String
        Dim i As Integer
        Do Until m_Pairs(0, i) = LCase(a_Word)
            i = i + 1
        Loop
        If Not m_Pairs(2, i) = "object" Then
            If Not m_Pairs(3, i) = "" Then
                GetDeleteTo = m_Pairs(3, i)
            Else
                GetDeleteTo = "none"
            End If
        Else
            If Not m_Pairs(3, i) = "" Then
                GetDeleteTo = m_Pairs(3, i)
            Else
                GetDeleteTo = "newobject"
            End If
        End If
    End Function

    ''' <summary>
    ''' Rewrites the store so ID, MENUID and HELPID names become numbers, AUTOID becomes an ID with
    ''' a fresh number, and DEFAULTBTNID is resolved.
    ''' </summary>
    Private Function HandleIDTags()
        Dim i As Integer
        Dim w As String
        Dim t As String

        ' Numeric IDs are registered first, under the name "-", so GetUniqueId does not hand them
        ' out to a symbolic ID or AUTOID that comes before them.
        For i = 0 To m_cStore
            w = LCase(m_Store(0, i))
            If (w = "id" Or w = "menuid" Or w = "helpid") And IsNumeric(m_Store(1, i)) Then AddMnemonic("-", m_Store(1, i))
        Next i

        For i = 0 To m_cStore
            w = LCase(m_Store(0, i))
            If w = "id" Or w = "menuid" Or w = "helpid" Then
                If Not IsNumeric(m_Store(1, i)) Then
                    ' A known name, from an #include or an earlier entry, reuses its number; a new
                    ' name gets a fresh number and is registered so later uses of it match.
                    If IsIdMnemonic(m_Store(1, i), t) Then
                        m_Store(1, i) = t
                    Else
                        t = GetUniqueId()
                        AddMnemonic(m_Store(1, i), t)
                        m_Store(1, i) = t
                    End If
                End If
            ElseIf w = "autoid" Then
                t = GetUniqueId()
                m_Store(0, i) = "id"
                m_Store(1, i) = t
                AddMnemonic("-", m_Store(1, i))
            ElseIf w = "defaultbtnid" Then
                ' An unknown non-numeric default button name becomes 0.
                If IsIdMnemonic(m_Store(1, i), t) Then
                    m_Store(1, i) = t
                ElseIf Not IsNumeric(m_Store(1, i)) Then
                    m_Store(1, i) = "0"
                End If
            ElseIf w = "bitmap" Then

            End If
        Next i
    End Function

    ''' <summary>
    ''' Counts up from 1000, kept between calls on this instance by Static, past every number in
    ''' m_IdList. It does not register its result, so callers add it with AddMnemonic or the next
    ''' call returns the same number. Example: with 1000 and 1001 registered it returns 1002.
    ''' </summary>
    Private Function GetUniqueId() As String
        Static Id As Integer = 1000
        Do Until Not IdExist(CStr(Id))
            Id = Id + 1
        Loop
        Return CStr(Id)
    End Function

    ''' <summary>
    ''' The comparison is on text, so 1000 and 01000 count as different IDs.
    ''' </summary>
    Private Function IdExist(ByVal a_Id As String) As Boolean
        Dim i
        For i = 0 To m_cIdList - 1
            If m_IdList(1, i) = a_Id Then
                IdExist = True
                Exit Function
            End If
        Next i
        IdExist = False
    End Function

    Private Function AddMnemonic(ByVal a_Name As String, ByVal a_Id As String)
        ReDim Preserve m_IdList(1, m_cIdList)
        m_IdList(0, m_cIdList) = a_Name
        m_IdList(1, m_cIdList) = a_Id
        m_cIdList = m_cIdList + 1
    End Function

    ''' <summary>
    ''' Evaluates each AT value into numbers, using the last undefstring before it for automatic
    ''' width and the FONT of the same object for text size. Each result becomes the prev values for
    ''' the next AT; before the first one they are all 0.
    ''' </summary>
    Private Function NewHandleATTags()
        Dim ln As Integer
        Dim i As Integer
        Dim At As StructPrevious
        Dim t() As String
        Dim Defstring As String
        Dim Font As Integer

        ' A While loop, as InsertATLine grows m_cStore and a For bound is read only once.
        Do While ln <= m_cStore
            If LCase(m_Store(0, ln)) = "undefstring" Then
                Defstring = m_Store(1, ln)
            End If
            If LCase(m_Store(0, ln)) = "at" Then
                'at stuff goes here
                i = ln + 1
                Font = 0
                ' FONT is looked for only up to the next object entry; without one the font is 0.
                Do Until m_Store(1, i) = "newobject" Or i >= m_cStore
                    If LCase(m_Store(0, i)) = "font" Then
                        Font = Val(m_Store(1, i))
                        Exit Do
                    End If
                    i = i + 1
                Loop

                t = m_Consumer.ChopATString(m_Store(1, ln))
                ' Width and height come first because their results are the auto values for left
                ' and top, which the center forms use. Example: a text width of 26 gives an auto
                ' width of 30.
                t(2) = Calculate(t(2), At, m_Consumer.TextWidth(Defstring, Font) + 4)
                t(3) = Calculate(t(3), At, m_Consumer.TextHeight(Font) + 1)
                t(0) = Calculate(t(0), At, CInt(t(2)))
                t(1) = Calculate(t(1), At, CInt(t(3)))

                At.Left = Val(t(0))
                At.Top = Val(t(1))
                At.Width = Val(t(2))
                At.Height = Val(t(3))
                At.Right = At.Left + At.Width
                At.Bottom = At.Top + At.Height
                ' When the fifth field from ChopATString is 4 the entry is written as (left top
                ' width height), otherwise as (left top); the computed size still feeds the prev
                ' values.
                If t(4) = "4" Then
                    m_Store(1, ln) = "(" & t(0) & " " & t(1) & " "
                    m_Store(1, ln) = m_Store(1, ln) & t(2) & " " & t(3) & ")"
                Else
                    m_Store(1, ln) = "(" & t(0) & " " & t(1) & ")"
                End If

            ElseIf LCase(m_Store(0, ln)) = "pulldown" Then
                InsertATLine(ln)
            End If
            ln = ln + 1
        Loop

    End Function

    ''' <summary>
    ''' Rewrites each AT value with its fields as given and no expressions evaluated: more than two
    ''' fields give (left top width height), otherwise (left top); PULLDOWN is handled as in
    ''' NewHandleATTags.
    ''' </summary>
    Private Function HandleATTags()
        Dim ln As Integer
        Dim t() As String
        Dim At As StructPrevious
        Dim Defstring As String

        For ln = 0 To m_cStore
            If LCase(m_Store(0, ln)) = "undefstring" Then
                Defstring = m_Store(1, ln)
            End If
            If LCase(m_Store(0, ln)) = "at" Then
                t = m_Consumer.ChopATString(m_Store(1, ln))

                At.Left = Val(t(0))
                At.Top = Val(t(1))
                At.Height = 11
                At.Width = 5 * Len(Defstring)
                If UBound(t) > 1 Then
                    At.Width = Val(t(2))
                    At.Height = Val(t(3))
                    At.Bottom = At.Top + At.Height
                    At.Right = At.Left + At.Width
                Else
                    At.Width = 0
                    At.Height = 0
                    At.Bottom = 0
                    At.Right = 0
                End If

                If UBound(t) > 1 Then
                    m_Store(1, ln) = "(" & t(0) & " " & t(1) & " "
                    m_Store(1, ln) = m_Store(1, ln) & t(2) & " " & t(3) & ")"
                Else
                    m_Store(1, ln) = "(" & t(0) & " " & t(1) & ")"
                End If
            ElseIf LCase(m_Store(0, ln)) = "pulldown" Then
                InsertATLine(ln)
            End If
        Next ln
    End Function

    ''' <summary>
    ''' The entry after the PULLDOWN must be an undefstring. Two AT entries of (0 0 0 0) go right
    ''' after it, and later entries shift down by two, copied from the end so none is overwritten.
    ''' Example: with m_cStore 10 and PULLDOWN at 4, entries 6 to 9 move to 8 to 11, and 6 and 7
    ''' become AT.
    ''' </summary>
    Private Function InsertATLine(ByVal a_LineNo As Integer)
        Dim i As Integer
        If Not (m_Store(0, a_LineNo + 1)) = "undefstring" Then
            Throw New Exception("PULLDOWN not correcly defined in input file.")
        End If
        a_LineNo = a_LineNo + 2

        m_cStore = m_cStore + 2
        ReDim Preserve m_Store(1, m_cStore)
        For i = m_cStore - 3 To a_LineNo Step -1
            m_Store(0, i + 2) = m_Store(0, i)
            m_Store(1, i + 2) = m_Store(1, i)
        Next i

        m_Store(0, a_LineNo) = "AT"
        m_Store(1, a_LineNo) = "(0 0 0 0)"
        m_Store(0, a_LineNo + 1) = "AT"
        m_Store(1, a_LineNo + 1) = "(0 0 0 0)"

    End Function

    ''' <summary>
    ''' Joins a quoted value ending in a backslash with the next entry's value. Example: "abc"\
    ''' followed by "def" gives "abcdef", and the second entry is blanked. Running backwards merges
    ''' a continued follower first, so a chain of any length ends up in its first entry.
    ''' </summary>
    Private Function HandleLongStrings()
        Dim i As Integer
        Dim t As String


        For i = m_cStore - 1 To 0 Step -1
            If Left(m_Store(1, i), 1) = """" And Right(m_Store(1, i), 1) = "\" Then
                ' Drops the backslash, then the closing quote of this part, and below the opening
                ' quote of the next part.
                t = m_Consumer.TrimString(Left(m_Store(1, i), Len(m_Store(1, i)) - 1))
                t = Left(t, Len(t) - 1)
                t = t & Right(m_Store(1, i + 1), Len(m_Store(1, i + 1)) - 1)
                m_Store(1, i) = t
                m_Store(1, i + 1) = ""
                m_Store(0, i + 1) = ""
            End If
        Next

    End Function

    ''' <summary>
    ''' Nothing gives the auto value; otherwise prev names and auto are replaced by numbers and the
    ''' text goes to StringMath. Example: prevright+2 with a previous right of 40 becomes 40+2.
    ''' </summary>
    Function Calculate(ByVal a_sValue As String, ByVal a_Prev As StructPrevious, ByVal a_AutoVal As Integer) As String
        Dim iValue As Integer

        If a_sValue Is Nothing Then
            Calculate = CStr(a_AutoVal)

        Else

            a_sValue = LCase(a_sValue)
            iValue = Val(a_sValue)

            a_sValue = Replace(a_sValue, "prevleft", CStr(a_Prev.Left))
            a_sValue = Replace(a_sValue, "prevtop", CStr(a_Prev.Top))
            a_sValue = Replace(a_sValue, "prevwidth", CStr(a_Prev.Width))
            a_sValue = Replace(a_sValue, "prevheight", CStr(a_Prev.Height))
            a_sValue = Replace(a_sValue, "prevright", CStr(a_Prev.Right))
            a_sValue = Replace(a_sValue, "prevbottom", CStr(a_Prev.Bottom))
            a_sValue = Replace(a_sValue, "auto", CStr(a_AutoVal))
            ' center places an item of size a_AutoVal about 80, and center@n about n. Example: a
            ' width of 31 gives 80 - 15.5 = 64.5; center@100 with a width of 30 gives 85.
            If Left(a_sValue, 6) = "center" Then
                If Left(a_sValue, 7) = "center@" Then
                    a_sValue = Val(Mid(a_sValue, 8)) - a_AutoVal / 2
                Else
                    a_sValue = 80 - a_AutoVal / 2

                End If


            End If

            Calculate = CStr(m_Consumer.StringMath(a_sValue))

        End If

    End Function

    ''' <summary>
    ''' a_sLine is passed by reference, so any value words taken here are removed and the caller
    ''' parses only what is left.
    ''' </summary>
    Private Function ActOn(ByVal a_sWord As String, ByRef a_sLine As String) As Boolean
        Dim count As Integer
        Dim Action As String
        Dim KeyType As String
        Dim value() As String
        ReDim value(30)
        ActOn = True

        If a_sWord = "#include" Then
            IncludeIds(a_sLine)
        End If

        If IsKeyWord(a_sWord, KeyType, Action) Then
            ' A numbers keyword takes numeric words until the first that is not. value holds 31
            ' words, so up to 30 numbers fit before that word, which is put back on the line to be
            ' parsed next.
            If KeyType = "numbers" Then
                NextWord(a_sLine, value(0))
                Do Until Not IsNumeric(value(count))
                    count = count + 1
                    NextWord(a_sLine, value(count))
                Loop
            ElseIf Not KeyType = "none" Then
                NextWord(a_sLine, value(0))
            Else
                value(0) = Nothing
            End If

            If KeyType = "numbers" Then
                Store(a_sWord, "literal", Nothing, Action)
                For i As Integer = 0 To count - 1
                    StoreLine("number", value(i))
                Next
                a_sLine = Trim(value(count) & " " & a_sLine)
            Else
                Store(a_sWord, KeyType, value(0), Action)
            End If

        Else
            ' A quoted word becomes a string entry. A number followed by three more numbers is
            ' read as an AT tag, while a lone number or a known ID name becomes a number entry. A
            ' lone backslash is skipped and anything else is logged.
            If Left(a_sWord, 1) = """" Then
                Store("string", "string", a_sWord, "string")
            ElseIf IsNumeric(a_sWord) Then
                ' Example: 10 20 30 40 becomes an AT with the value (10 20 30 40), handled by
                ' running ActOn again as for an AT keyword.
                If IsAlternateTypeATTag(a_sWord, a_sLine) Then
                    ActOn("AT", a_sLine)
                Else
                    StoreLine("number", a_sWord)
                End If
            ElseIf Not a_sWord = "\" Then
                If IsIdMnemonic(a_sWord, value(0)) Then
                    StoreLine("number", value(0))
                Else
                    m_Logger.LogMessage("Unknown keyword '" & a_sWord & "' at line " & m_cLinenumber)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Matching is case-sensitive, and with duplicate names the earliest entry wins.
    ''' </summary>
    Private Function IsIdMnemonic(ByVal a_Word As String, ByRef a_Value As String) As Boolean
        Dim i As Integer
        For i = 0 To m_cIdList - 1
            If m_IdList(0, i) = a_Word Then
                a_Value = m_IdList(1, i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The first and last characters of a_FileName are the delimiters around the name and are
    ''' dropped. Each line beginning exactly with #define adds its next two words as a name and
    ''' number, so #define ID_A 5 adds ID_A with 5.
    ''' </summary>
    Private Function IncludeIds(ByVal a_FileName As String)
        Dim ln, Type, Value As String
        a_FileName = Mid(a_FileName, 2)
        a_FileName = Left(a_FileName, Len(a_FileName) - 1)
        Dim sr As StreamReader = New _
            StreamReader(m_Consumer.GetPath & a_FileName)
        ln = sr.ReadLine
        Do Until ln Is Nothing
            If Left(ln, 7) = "#define" Then
                m_Consumer.ConsumeWord(ln, "ignore")
                m_Consumer.ConsumeWord(ln, Type)
                m_Consumer.ConsumeWord(ln, Value)
                ReDim Preserve m_IdList(1, m_cIdList)
                m_IdList(0, m_cIdList) = Type
                m_IdList(1, m_cIdList) = Value
                m_cIdList = m_cIdList + 1

            End If
            ln = sr.ReadLine
        Loop
        sr.Close()

    End Function

    ''' <summary>
    ''' Needs three or more words with the last three numeric; a_Line is then replaced by (a_Word w1
    ''' w2 w3) built from those last three.
    ''' </summary>
    Private Function IsAlternateTypeATTag(ByVal a_Word As String, ByRef a_Line As String) As Boolean

        Dim First As String
        Dim i As Integer
        Dim j As Integer
        Dim tWord As String
        Dim Line() As String
        ' The words are taken from a copy, so a line that is not the alternate form stays whole.
        Dim Rest As String = a_Line

        Do While Not m_Consumer.ConsumeWord(Rest, tWord) = 0
            ReDim Preserve Line(i)
            Line(i) = tWord
            i = i + 1
        Loop

        If Line Is Nothing Then
            Return False
        End If
        If i > 2 Then
            For j = UBound(Line) - 2 To UBound(Line)
                If Not IsNumeric(Line(j)) Then
                    Return False
                End If
            Next j
            First = "(" & a_Word
            For j = UBound(Line) - 2 To UBound(Line)
                First = First & " " & Line(j)
            Next j
            First = First & ")"

            a_Line = First
            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The lowercased word is matched against column 0, so keywords must be written in lower case
    ''' in pairs.ini.
    ''' </summary>
    Private Function IsKeyWord(ByVal a_sWord As String, ByRef a_sValue As String, ByRef a_sAction As String) As Boolean
        Dim i As Integer

        a_sWord = LCase(a_sWord)
        For i = 0 To 200
            If m_Pairs(0, i) = a_sWord Then
                a_sValue = m_Pairs(1, i)
                a_sAction = m_Pairs(2, i)
                Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' object writes the keyword with the value newobject, the marker at which ThereAreMore and
    ''' GetKeywordValue stop, then the value word as key with its type as value. value writes
    ''' keyword and value, literal writes the keyword as both, and string writes an undefstring
    ''' entry; any other action throws with the line number.
    ''' </summary>
    Private Function Store(ByVal a_sWord As String, ByVal a_sValueType As String, ByVal a_sValue As String, ByVal a_sAction As String)
        Select Case a_sAction
            Case "object"
                StoreLine(a_sWord, "newobject")
                If Not a_sValueType = "none" Then
                    StoreLine(a_sValue, a_sValueType)
                End If
            Case "value"
                StoreLine(a_sWord, a_sValue)
            Case "literal"
                StoreLine(a_sWord, a_sWord)
            Case "string"
                StoreLine("undefstring", a_sValue)
            Case Else
                Throw New Exception("Error: Unknown action='" & a_sAction & "' keyword='" & a_sWord _
                                    & "' at line " & CStr(m_cLinenumber))
        End Select
    End Function

    ''' <summary>
    ''' The array is regrown to end past m_cStore, which the loops that run up to m_cStore rely on.
    ''' </summary>
    Private Function StoreLine(ByVal a_Key As String, ByVal a_Value As String)
        m_Store(0, m_cStore) = a_Key
        m_Store(1, m_cStore) = a_Value
        m_cStore = m_cStore + 1
        ReDim Preserve m_Store(1, m_cStore + 1)
    End Function

    ''' <summary>
    ''' Each line of pairs.ini that is not blank and does not start with % fills one row with its
    ''' first four words; missing words are stored empty.
    ''' </summary>
    Private Function InitLang(ByVal a_sPath As String)

        Dim sr As StreamReader = New StreamReader(a_sPath & "\pairs.ini")
        Dim ln, wd As String
        Dim linecount As Integer
        Dim wordcount As Integer

        ln = sr.ReadLine
        Do Until ln Is Nothing
            If Not Trim(ln) = "" And Not Left(ln, 1) = "%" Then
                For wordcount = 0 To 3
                    NextWord(ln, wd)
                    m_Pairs(wordcount, linecount) = wd
                Next wordcount
                linecount = linecount + 1
            End If
            ln = sr.ReadLine
        Loop
        sr.Close()

    End Function

    ''' <summary>
    ''' Returns 1 with the first word split off, or 0 with an empty word for an empty line. Words
    ''' end at a space, but a quoted word runs to its closing quote and a bracketed one to its
    ''' closing parenthesis. Example: (10 20) font 8 gives (10 20) and leaves font 8.
    ''' </summary>
    Private Function NextWord(ByRef a_Line As String, ByRef a_Word As String) As Integer
        Dim i As Integer

        If Not a_Line = "" Then
            For i = 1 To Len(a_Line)
                If Mid(a_Line, i, 1) = " " Then Exit For
            Next i
            ' An unclosed quote or parenthesis runs to the end of the line.
            If Left(a_Line, 1) = """" Then
                ' The character after the closing quote stays with the word, which is how "abc"\
                ' keeps its backslash for HandleLongStrings.
                i = InStr(2, a_Line & """", """") + 1
            End If
            If Left(a_Line, 1) = "(" Then
                i = InStr(2, a_Line & ")", ")") + 1
            End If

            a_Word = TrimString(Mid(a_Line, 1, i))
            a_Line = TrimString(Mid(a_Line, i))
            NextWord = 1
        Else
            NextWord = 0
            a_Word = ""
        End If
    End Function

    ''' <summary>
    ''' Tabs become spaces before trimming both ends; a Nothing input gives an empty string.
    ''' </summary>
    Private Function TrimString(ByVal a_String As String) As String
        Dim i As Integer
        Dim rVal As String

        For i = 1 To Len(a_String)
            If Mid(a_String, i, 1) = vbTab Then
                rVal = rVal & " "
            Else
                rVal = rVal & Mid(a_String, i, 1)
            End If
        Next

        TrimString = Trim(rVal)

    End Function
End Class
