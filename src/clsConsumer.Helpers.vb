' Supplies text helpers for a line-oriented parser. The Consume functions take a leading number,
' word, quoted string or parenthesised group off a line passed by reference and leave the trimmed
' remainder, so repeated calls walk a line from left to right. TrimString is the cleanup each of
' them applies to what remains. ChopATString builds on ConsumeWord to split a parenthesised group
' into words. StringMath evaluates integer arithmetic text by resolving parentheses recursively
' and then handing single operations to StringMathCalc, which rewrites the text in place.
' StorePath and GetPath share m_InputPath, so GetPath returns what the last StorePath call kept.
Partial Public Class clsConsumer

    '=================================================================================================
    Public Function TextWidth(ByVal a_Text As String, ByVal a_FontId As Integer) As Integer
        '================================================================
        '-  Description: This function calculates length of the string

        Dim l_Index As Integer
        Dim l_sum As Integer

        ' Adds one Fontwidth value per character, looked up by font id and character code, so an
        ' empty string gives 0.
        For l_Index = 1 To Len(a_Text)
            l_sum = l_sum + Fontwidth(a_FontId, Asc(Mid(a_Text, l_Index, 1)))
        Next l_Index

        TextWidth = l_sum

    End Function
    '================================================================================================
    Public Function TextHeight(ByVal a_FontId As Integer) As Integer
        '================================================================
        '-  Description: This function returns the height of the font

        TextHeight = FontHeight(a_FontId)

    End Function
    '================================================================================================
    Public Function StorePath(ByVal a_FileName As String)
        '================================================================
        '-  Description: Store the Path to the result file

        Dim l_Position As Integer
        Dim l_Path As String

        ' Keeps everything up to and including the last directory separator of the platform, so
        ' "C:\in\file.rc" stores "C:\in\" and "/home/user/app/app.rcp" stores "/home/user/app/".
        l_Position = InStr(a_FileName, IO.Path.DirectorySeparatorChar)
        While l_Position > 0
            l_Path = l_Path & Left(a_FileName, l_Position)
            ' Cutting off the part already kept lets the next InStr find the following separator,
            ' so each pass moves down one directory level.
            a_FileName = Mid(a_FileName, l_Position + 1)
            l_Position = InStr(a_FileName, IO.Path.DirectorySeparatorChar)
        End While

        m_InputPath = l_Path

        Exit Function

    End Function
    '================================================================================================
    Public Function GetPath() As String
        '================================================================
        '-  Description: Return the Path to the result file

        GetPath = m_InputPath

    End Function
    '================================================================================================
    Public Function TrimString(ByVal a_String As String) As String
        '================================================================
        '-  Description: Check for the tabulator and replace it with the space

        Dim l_Index As Integer
        Dim l_Char As String
        Dim l_Line As String

        ' Only tabs are changed and inner spaces stay; Trim then drops only leading and trailing
        ' spaces, so tab, "a b", tab becomes "a b".
        For l_Index = 1 To Len(a_String)
            l_Char = Mid(a_String, l_Index, 1)
            If l_Char = vbTab Then
                l_Line = l_Line & " "
            Else
                l_Line = l_Line & l_Char
            End If
        Next l_Index

        TrimString = Trim(l_Line)

    End Function
    '================================================================================================
    Public Function ConsumeNumber(ByRef aLine As String) As String
        '================================================================
        '-  Description: Get a number from the line and remove it.

        Dim l_Position As Integer
        Dim l_Number As String

        ' The added space guarantees that InStr finds one, so a line holding only a number, such
        ' as "12", is read whole and leaves an empty remainder.
        aLine = aLine & " "
        l_Position = InStr(aLine, " ", CompareMethod.Text)

        ' Val reads the leading digits, so "12 34" gives 12 and the rest " 34 " is trimmed to
        ' "34"; the number is returned as text.
        l_Number = Val(Mid(aLine, 1, l_Position))
        aLine = TrimString(Mid(aLine, l_Position))

        ConsumeNumber = l_Number

    End Function
    '================================================================================================
    Public Function ConsumeWord(ByRef a_Line As String, ByRef a_Word As String) As Integer
        '================================================================
        '-  Description: Take the word away from the line.

        Dim l_Index As Integer

        If a_Line <> "" Then
            ' If no space is found the loop ends with l_Index one past the end, so the whole line
            ' becomes the word and the line becomes empty.
            For l_Index = 1 To Len(a_Line)
                If Mid(a_Line, l_Index, 1) = " " Then Exit For
            Next
            ' For "10  20" the index stops at 3, so the word is "10" and the rest is "20", since
            ' TrimString removes the extra space.
            a_Word = TrimString(Mid(a_Line, 1, l_Index))
            a_Line = TrimString(Mid(a_Line, l_Index))
            ' The 1 or 0 result lets callers loop on the return value until the line runs out, as
            ' ChopATString does.
            ConsumeWord = 1
        Else
            ConsumeWord = 0
            a_Word = ""
        End If


    End Function
    '================================================================================================
    Public Function ConsumeString(ByRef a_Line As String, _
                                  Optional ByRef a_String As String = "") As String
        '================================================================
        '-  Description: Parse the string with the delimiters

        Dim l_Position As Integer

        ' The line is expected to start with the opening quote, so the search for the closing one
        ' begins at the second character; for "abc" rest, l_Position is 5, the text is abc and the
        ' line becomes rest.
        l_Position = InStr(2, a_Line, Chr(34), CompareMethod.Text)
        If l_Position > 0 Then
            a_String = Mid(a_Line, 2, l_Position - 2)
        Else
            a_String = ""
        End If
        ConsumeString = a_String

        ' Without a closing quote l_Position is 0, so the whole line is kept, only trimmed, and
        ' the returned text is empty.
        a_Line = TrimString(Mid(a_Line, l_Position + 1))

    End Function
    '================================================================================================
    Public Function ConsumeParethesis(ByRef a_Line As String, ByRef a_String As String)

        Dim l_Position As Integer

        ' Works like ConsumeString but ends at the first ")": "(1 2) x" gives "1 2" and leaves
        ' "x"; nested parentheses are not matched.
        l_Position = InStr(2, a_Line, ")", CompareMethod.Text)
        a_String = Mid(a_Line, 2, l_Position - 2)
        a_Line = TrimString(Mid(a_Line, l_Position + 1))

    End Function
    '================================================================================================
    Public Function RemoveSubtype(ByVal a_Word As String)
        '================================================================

        Dim l_SubtypePosition As Integer

        ' Splits at the first dot only: "A.B.C" gives "A" here and "B.C" from KeepSubtype, and a
        ' word without a dot comes back unchanged from both.
        l_SubtypePosition = InStr(a_Word, ".")
        If l_SubtypePosition > 0 Then
            RemoveSubtype = Left(a_Word, l_SubtypePosition - 1)
        Else
            RemoveSubtype = a_Word
        End If

    End Function
    '================================================================================================
    Public Function KeepSubtype(ByVal a_word As String)
        '================================================================

        Dim l_SubtypePosition As Integer

        l_SubtypePosition = InStr(a_word, ".")
        If l_SubtypePosition > 0 Then
            KeepSubtype = Mid(a_word, l_SubtypePosition + 1)
        Else
            KeepSubtype = a_word
        End If

    End Function
    '================================================================================================
    Public Function ChopATString(ByVal a_String As String) As String()
        '================================================================

        Dim l_Word As String
        Dim l_Words(4) As String
        Dim l_Index As Integer

        ' At most one parenthesis is stripped at each end, and each end is checked on its own.
        If Mid(a_String, 1, 1) = "(" Then a_String = Mid(a_String, 2)

        If Right(a_String, 1) = ")" Then a_String = Left(a_String, Len(a_String) - 1)

        ' Words fill slots 0 to 3 in order, and slots past the last word stay unset.
        While ConsumeWord(a_String, l_Word)
            l_Words(l_Index) = l_Word
            l_Index = l_Index + 1
        End While

        ' Slot 4 holds the word count as text, so "(1 2 3 4)" gives "1","2","3","4","4", while "(5
        ' 6)" gives "5","6", two unset slots and "2".
        l_Words(4) = l_Index

        If l_Words Is Nothing Then l_Words = ChopATString("(0 0 0 0)")

        ChopATString = l_Words

    End Function
    '================================================================================================
    Public Function StringMath(ByVal a_String As String) As Integer
        '================================================================
        '-  Description: Calculation function

        Dim l_ClosePara As Integer
        Dim l_OpenPara As Integer

        ' The last "(" is the innermost, so the first ")" after it is its own.
        l_OpenPara = InStrRev(a_String, "(")
        If IsNumeric(a_String) Then
            StringMath = Val(a_String)
            Exit Function
        ElseIf l_OpenPara Then
            ' The innermost group's content is evaluated recursively and its value spliced in, and
            ' then the whole text is evaluated again, so "2*(3+4)" becomes "2*7" and then 14; each
            ' round removes one pair of parentheses.
            l_ClosePara = InStr(l_OpenPara, a_String, ")")
            a_String = Left(a_String, l_OpenPara - 1) & StringMath(Mid(a_String, l_OpenPara + 1, l_ClosePara - l_OpenPara - 1)) & Mid(a_String, l_ClosePara + 1)
            StringMath = Val(StringMath(a_String))
            Exit Function
        End If

        ' Each pass handles the first "*" or "/", whichever comes first, and only then the first "+"
        ' or "-", so each rank goes from left to right. Text with no operator left ends the loop,
        ' and Val reads it.
        While (Not IsNumeric(a_String))
            ' StringMathCalc rewrites a_String in place, so after each successful call the loop
            ' tests the shortened text again; for "10+2*3" the first pass gives "10+6" and the
            ' next gives "16".
            If StringMathCalc(a_String, "*", "/") Then
            ElseIf StringMathCalc(a_String, "/", "*") Then
            ElseIf StringMathCalc(a_String, "+", "-") Then
            ElseIf StringMathCalc(a_String, "-", "+") Then
            Else
                Exit While
            End If
        End While

        StringMath = Val(a_String)

    End Function
    '================================================================================================
    Public Function StringMathCalc(ByRef a_Expression As String, ByVal a_Operator As String, ByVal a_Rival As String) As Boolean
        '================================================================
        '-  Description: Calculate the mathematical expression

        Dim l_Position As Integer
        Dim l_Operand1 As Integer
        Dim l_Operand2 As Integer
        Dim l_LeftIndex As Integer
        Dim l_RightIndex As Integer
        Dim l_Result As String
        Dim l_LeftString As String
        Dim l_RightString As String

        ' The search starts at the second character, as a minus in front is the sign of the first
        ' operand. When a_Rival comes before the operator, this pass is left to a_Rival.
        l_Position = InStr(2, a_Expression, a_Operator)
        If InStr(2, Left(a_Expression, l_Position), a_Rival) > 0 Then l_Position = 0
        If l_Position > 0 Then
            l_LeftIndex = l_Position - 1
            l_RightIndex = l_Position + 1

            ' Walks left over digits to the start of the first operand, stopping on the character
            ' before it or at position 1, so a leading minus sign, as in "-3+1", becomes part of
            ' the operand.
            While (IsNumeric(Mid(a_Expression, l_LeftIndex, 1)) And l_LeftIndex > 1)
                l_LeftIndex = l_LeftIndex - 1
            End While

            ' Walks right over digits in the same way, stopping on the first non-digit or at the
            ' last character.
            While (IsNumeric(Mid(a_Expression, l_RightIndex, 1)) And l_RightIndex < Len(a_Expression))
                l_RightIndex = l_RightIndex + 1
            End While

            ' If the walk stopped short of the end, it stands on the next operator, which then
            ' starts the text kept on the right and is left out of the operand.
            If l_RightIndex < Len(a_Expression) Then
                l_RightString = Mid(a_Expression, l_RightIndex)
                l_RightIndex = l_RightIndex - 1
            Else
                l_RightString = ""
            End If

            ' The character where the left walk stopped is kept with the text before it; at
            ' position 1 nothing is kept and the operand starts at the first character.
            If l_LeftIndex > 1 Then
                l_LeftString = Left(a_Expression, l_LeftIndex)
                l_LeftIndex = l_LeftIndex + 1
            Else
                l_LeftString = ""
            End If

            ' For "10+2*3" with "*" at 5, the bounds come out as 4 to 4 and 6 to 6, giving
            ' operands 2 and 3.
            l_Operand1 = Val(Mid(a_Expression, l_LeftIndex, l_Position - l_LeftIndex))
            l_Operand2 = Val(Mid(a_Expression, l_Position + 1, l_RightIndex - l_Position))

            Select Case a_Operator

                Case "*"
                    l_Result = l_Operand1 * l_Operand2

                Case "/"
                    ' Int rounds the quotient down, so 7/2 gives 3 and -7/2 gives -4.
                    l_Result = Int(l_Operand1 / l_Operand2)

                Case "+"
                    l_Result = l_Operand1 + l_Operand2

                Case "-"
                    l_Result = l_Operand1 - l_Operand2

            End Select

            ' Only this one operation is replaced by its result, so "10+2*3" becomes "10+6" and
            ' the rest of the text is left for later passes.
            a_Expression = l_LeftString & l_Result & l_RightString
            StringMathCalc = True

        Else
            ' False tells StringMath that this operator has nothing to do on this pass, so it
            ' tries the next one.
            StringMathCalc = False
        End If

    End Function

End Class
