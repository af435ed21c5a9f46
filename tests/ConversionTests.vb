''' <summary>
''' The conversion job, and the rules of pairs.ini and xrdmodel.ini that it rests on.
''' </summary>
Public Class ConversionTests

    <Fact> Public Sub ConvertsFormMenuAlertAndBitmap()
        Dim l_Folder As String = NewFolder()
        Dim l_Log As String = ""
        IO.File.WriteAllText(IO.Path.Combine(l_Folder, "ids.h"), Lines("#define MainForm 1000", "#define MainMenu 1100"))
        Using l_Bitmap As New Drawing.Bitmap(16, 8, Drawing.Imaging.PixelFormat.Format1bppIndexed)
            l_Bitmap.Save(IO.Path.Combine(l_Folder, "pic.bmp"), Drawing.Imaging.ImageFormat.Bmp)
        End Using
        Using l_Bitmap As New Drawing.Bitmap(4, 4, Drawing.Imaging.PixelFormat.Format24bppRgb)
            l_Bitmap.Save(IO.Path.Combine(l_Folder, "photo.bmp"), Drawing.Imaging.ImageFormat.Bmp)
        End Using

        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "#include ""ids.h""", _
            "FORM ID MainForm AT (0 0 160 160)", "MENUID MainMenu", "BEGIN", _
            "  TITLE ""Main""", _
            "  BUTTON ""OK"" ID 1001 AT (10 140 AUTO AUTO)", _
            "END", _
            "MENU ID MainMenu", "BEGIN", "  PULLDOWN ""File""", "  BEGIN", _
            "    MENUITEM ""Quit"" ID 1101 ""Q""", _
            "  END", "END", _
            "ALERT ID 3000", "BEGIN", "  TITLE ""Oops""", "  MESSAGE ""Sure?""", "  BUTTONS ""Yes""", "END", _
            "BITMAP ID 4000 ""pic.bmp""", "BITMAP ID 4001 ""photo.bmp"""), l_Log, l_Folder)

        ' The log must hold the note and nothing else, so no part of this script may produce a
        ' logged message.
        Assert.Equal(Note & vbCrLf, l_Log)
        ' The root's children are expected in the same order as the resources in the script.
        Assert.Equal("FORM_RESOURCE MENU_BAR_RESOURCE ALERT_RESOURCE BITMAP_RESOURCE BITMAP_RESOURCE", _
                     String.Join(" ", l_Xrd.DocumentElement.ChildNodes.Cast(Of Xml.XmlNode)().Select(Function(n) n.Name)))
        Assert.Equal("1000 1000 1100 1100", Values(l_Xrd, "//FORM_RESOURCE/@RESOURCE_ID | //FORM_ID | //FORM_RESOURCE/MENU_ID | //MENU_BAR_RESOURCE/@RESOURCE_ID"))
        ' AUTO AUTO is expected to size the "OK" button to 25 by 12 in the default font.
        Assert.Equal("""Main"" 1001 10 140 25 12", Values(l_Xrd, "//FORM_TITLE/TEXT | //FORM_BUTTON/ID | //FORM_BUTTON/BOUNDS/*"))
        Assert.Equal("""File"" 1101 ""Quit"" ""Q""", Values(l_Xrd, "//MENU/TITLE | //MENU_ITEM/*"))
        Assert.Equal("INFORMATION_ALERT ""Oops"" ""Sure?"" ""Yes""", Values(l_Xrd, "//ALERT_TYPE | //ALERT_RESOURCE/TITLE | //MESSAGE | //BUTTONS/TEXT"))
        Assert.Equal("16 8 1 ""pic.bmp"" 4 4 24 ""photo.bmp""", Values(l_Xrd, "//BITMAP/WIDTH | //BITMAP/HEIGHT | //BIT_DEPTH | //BITMAP_FILE"))
    End Sub

    <Fact> Public Sub FontTablesSizeAutoAndCenteredControls()
        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "FORM ID 1 AT (0 0 160 160)", "BEGIN", _
            "  BUTTON ""OK"" ID 2 AT (CENTER@50 140 AUTO AUTO)", _
            "  BUTTON ""OK"" ID 3 AT (0 0 AUTO AUTO) FONT 2", _
            "  LABEL ""Name:"" ID 4 AT (CENTER 30)", _
            "END"))

        ' The left edge 38 is 50 minus 12, half the 25-wide button in whole numbers, and FONT 2
        ' makes the same "OK" button 27 by 15.
        Assert.Equal("38 140 25 12 0 0 27 15", Values(l_Xrd, "//FORM_BUTTON/BOUNDS/*"))
        Assert.Equal("61 30", Values(l_Xrd, "//FORM_LABEL/LOCATION/*"))
    End Sub

    ''' <summary>
    ''' Each AT term is reduced as text by StringMath once the PREV names are filled in from the
    ''' button before.
    ''' </summary>
    <Fact> Public Sub AtTermsTakeThePreviousRectangle()
        ' A term that is no number must not keep the arithmetic looping, so the run has a limit.
        Dim l_Run As Task(Of Xml.XmlDocument) = Task.Run(Function() Convert(Lines( _
            "FORM ID 1 AT (0 0 160 160)", "BEGIN", _
            "  BUTTON ""A"" ID 2 AT (10 20 30 40)", _
            "  BUTTON ""B"" ID 3 AT (PREVRIGHT+5 PREVTOP PREVWIDTH PREVHEIGHT-2*5)", _
            "  BUTTON ""C"" ID 4 AT (PREVLEFT PREVBOTTOM+4 2+3*4 7/2)", _
            "  BUTTON ""D"" ID 5 AT (PREVLEFT-50-5 PREVTOP-20+10 40/4*2 WIDTH)", _
            "END")))
        Assert.True(l_Run.Wait(30000), "The conversion did not end.")
        Dim l_Xrd As Xml.XmlDocument = l_Run.Result

        ' The expected values trace through StringMath. For B, "40-2*5" does the "*" pass first,
        ' giving "40-10" and then 30. For C, "2+3*4" gives 14, and "7/2" gives 3 through Int. For
        ' D, "45-50-5" gives "-5-5", and the leading minus stays with the first operand, giving
        ' -10. "54-20+10" skips "+" because "-" comes first, giving 44. "40/4*2" does "/" first,
        ' giving 20. WIDTH is no number, so the loop leaves it and Val gives 0.
        Assert.Equal("10 20 30 40 45 20 30 30 45 54 14 3 -10 44 20 0", Values(l_Xrd, "//FORM_BUTTON/BOUNDS/*"))
        ' The last "(" is at position 2, so "1+2" is reduced first to give "(3*3)", and the next
        ' call reduces that to 9.
        Assert.Equal(9, New clsConsumer(StartPath).StringMath("((1+2)*3)"))
    End Sub

    ''' <summary>
    ''' Only OkButton is defined, so the other names must get numbers handed out.
    ''' </summary>
    <Fact> Public Sub IdsComeFromIncludesOrAreHandedOut()
        Dim l_Folder As String = NewFolder()
        IO.File.WriteAllText(IO.Path.Combine(l_Folder, "ids.h"), Lines("#define OkButton 1001"))

        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "#include ""ids.h""", _
            "FORM ID 1000 AT (0 0 160 160)", "DEFAULTBTNID Nowhere", "BEGIN", _
            "  BUTTON ""A"" ID OkButton AT (0 0 9 9)", _
            "  BUTTON ""B"" ID Loose AT (0 0 9 9)", _
            "  BUTTON ""C"" AUTOID AT (0 0 9 9)", _
            "  BUTTON ""D"" ID Loose AT (0 0 9 9)", _
            "  BUTTON ""E"" ID 1002 AT (0 0 9 9)", _
            "END"), , l_Folder)

        ' A default button name that nothing defines is expected to come out as 0.
        Assert.Equal("0", Values(l_Xrd, "//DEFAULT_BUTTON"))
        ' The handed-out numbers skip 1002, which button E uses. The second Loose gets 1003 again,
        ' the same as the first.
        Assert.Equal("1001 1003 1004 1003 1002", Values(l_Xrd, "//FORM_BUTTON/ID"))
    End Sub

    ''' <summary>
    ''' A trailing backslash continues a string onto the next line. The second label gives its id
    ''' with no ID keyword. The push button gives its bounds after GROUP with no AT.
    ''' </summary>
    <Fact> Public Sub ContinuedStringsAlternatePositionsAndNumberLists()
        Dim l_Log As String = ""
        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "FORM ID 1 AT (0 0 160 160)", "BEGIN", _
            "  LABEL ""Sample ""\", _
            "        ""text"" AUTOID AT (1 2)", _
            "  LABEL ""Size"" 1005 AT (5 6)", _
            "  PUSHBUTTON ""1"" ID 10 GROUP 3 10 70 20 12", _
            "  TABLE ID 11 AT (0 90 100 22) COLUMNWIDTHS 40 60 ROWS 2 COLUMNS 2", _
            "END"), l_Log)

        Assert.Equal(Note & vbCrLf, l_Log)
        Assert.Equal("1 2 ""Sample text"" 5 6 ""Size""", Values(l_Xrd, "//FORM_LABEL/LOCATION/* | //FORM_LABEL/TEXT"))
        Assert.Equal("10 70 20 12 3", Values(l_Xrd, "//FORM_PUSH_BUTTON/BOUNDS/* | //FORM_PUSH_BUTTON/GROUP_ID"))
        ' Two rows are expected to give two row heights of 11.
        Assert.Equal("40 60 11 11", Values(l_Xrd, "//COLUMN_WIDTH | //ROW_HEIGHT"))
    End Sub

    <Fact> Public Sub FlagsModalAndAlertTypeTurnOverDefaults()
        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "FORM ID 1 AT (0 0 160 160)", "BEGIN", _
            "  BUTTON ""A"" ID 2 AT (0 0 9 9)", _
            "  BUTTON ""B"" ID 3 AT (0 0 9 9) NOFRAME RIGHTANCHOR", _
            "  CHECKBOX ""C"" ID 4 AT (0 0 9 9)", _
            "  CHECKBOX ""D"" ID 5 AT (0 0 9 9) CHECKED", _
            "  FIELD ID 6 AT (0 0 9 9)", _
            "  FIELD ID 7 AT (0 0 9 9) UNDERLINED", _
            "END", _
            "FORM ID 8 AT (0 0 160 160)", "MODAL", "BEGIN", "END", _
            "ALERT ID 9", "WARNING", "BEGIN", "END", _
            "ALERT ID 10", "BEGIN", "END"))

        ' NOFRAME and RIGHTANCHOR turn the frame and the left anchor from their defaults.
        Assert.Equal("TRUE STANDARD_BUTTON_FRAME FALSE NO_BUTTON_FRAME", Values(l_Xrd, "//BUTTON_FRAME | //FORM_BUTTON/LEFT_ANCHOR"))
        Assert.Equal("False True", Values(l_Xrd, "//SELECTED"))
        Assert.Equal("NO_UNDERLINE GRAY_UNDERLINE", Values(l_Xrd, "//UNDERLINE"))
        ' MODAL on the second form is expected to set both MODAL and SAVE_BEHIND.
        Assert.Equal("FALSE FALSE TRUE TRUE", Values(l_Xrd, "//MODAL | //SAVE_BEHIND"))
        Assert.Equal("WARNING_ALERT INFORMATION_ALERT", Values(l_Xrd, "//ALERT_TYPE"))
    End Sub

    ''' <summary>
    ''' Each PULLDOWN must keep only the items between its own BEGIN and END.
    ''' </summary>
    <Fact> Public Sub PulldownsKeepTheirOwnItems()
        Dim l_Log As String = ""
        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "MENU ID 1100", "BEGIN", _
            "  PULLDOWN ""Options""", "  BEGIN", _
            "    MENUITEM ""About"" ID 1101 ""A""", _
            "    MENUITEM SEPARATOR", _
            "    MENUITEM ""Help"" ID 1102", _
            "  END", _
            "  PULLDOWN ""Edit""", "  BEGIN", _
            "    MENUITEM ""Copy"" ID 1111 ""C""", _
            "  END", _
            "END", _
            "FORM ID 1 AT (0 0 160 160)", "BEGIN", _
            "  BUTTON ""OK"" ID 2 AT (CENTER 140 AUTO AUTO)", _
            "END"), l_Log)

        Assert.Equal(Note & vbCrLf, l_Log)
        ' The separator comes out as the single value TRUE between the items of the first menu.
        Assert.Equal("1101 ""About"" ""A"" TRUE 1102 ""Help""", Values(l_Xrd, "//MENU[1]/MENU_ITEMS/MENU_ITEM/*"))
        Assert.Equal("1111 ""Copy"" ""C""", Values(l_Xrd, "//MENU[2]/MENU_ITEMS/MENU_ITEM/*"))
        Assert.Equal("0 0 0 0 0 0 0 0", Values(l_Xrd, "//MENU[2]/BOUNDS/* | //MENU[2]/TITLE_BOUNDS/*"))
        ' The inserted AT entries must not leave the last entries of the script unworked.
        Assert.Equal("68 140 25 12", Values(l_Xrd, "//FORM_BUTTON/BOUNDS/*"))

        ' A PULLDOWN with no title is expected to raise an exception with this exact message.
        Dim l_Error As Exception = Assert.ThrowsAny(Of Exception)(Function() Convert(Lines( _
            "MENU ID 1100", "BEGIN", "  PULLDOWN", "  BEGIN", "  END", "END")))
        Assert.Equal("PULLDOWN not correcly defined in input file.", l_Error.Message)
    End Sub

    ''' <summary>
    ''' A block comment over two lines and a line comment must be skipped, an unknown keyword must
    ''' be logged, and so must the missing AT.
    ''' </summary>
    <Fact> Public Sub UnknownKeywordsAndMissingElementsAreLogged()
        Dim l_Log As String = ""
        Dim l_Xrd As Xml.XmlDocument = Convert(Lines( _
            "/* two", "   lines */", _
            "FORM ID 1", _
            "// no AT", _
            "BEGIN", _
            "  LABEL ""x"" AUTOID AT (1 1)", _
            "  SLIDER", _
            "END"), l_Log)

        ' The lines read to get past a comment are not counted, so SLIDER is on line 5.
        Assert.Equal(Note & vbCrLf & "Unknown keyword 'SLIDER' at line 5" & vbCrLf & _
                     "Keyword at not found in input file." & vbCrLf, l_Log)
        ' The form still comes out with id 1 even though its AT is missing.
        Assert.Equal("1 True", Values(l_Xrd, "//FORM_ID | //FORM_RESOURCE/*[2]"))
    End Sub

    ''' <summary>
    ''' The rule folder gets copies of pairs.ini and fonts.ini and a two-line xrdmodel.ini, so the
    ''' last entry is the file's final line.
    ''' </summary>
    <Fact> Public Sub TheLastProgramMayRunToTheEndOfTheRuleFile()
        Dim l_Rules As String = NewFolder()
        For Each l_File As String In {"pairs.ini", "fonts.ini"}
            IO.File.Copy(IO.Path.Combine(StartPath, l_File), IO.Path.Combine(l_Rules, l_File))
        Next
        IO.File.WriteAllText(IO.Path.Combine(l_Rules, "xrdmodel.ini"), Lines("root onlytag RESOURCES", "*version 1"))

        Assert.Equal("1", Values(Convert(Lines("FORM ID 1", "BEGIN", "END"), , , l_Rules), "/RESOURCES/VERSION"))
    End Sub

    <Fact> Public Sub StorePathKeepsTheFolderOfThePlatformPath()
        Dim l_Consumer As New clsConsumer(StartPath)
        Dim l_Separator As String = IO.Path.DirectorySeparatorChar

        ' StorePath keeps everything up to the last separator, so with "/" this is
        ' "/home/app/app.rcp", which is cut to "/home/app/".
        l_Consumer.StorePath(l_Separator & "home" & l_Separator & "app" & l_Separator & "app.rcp")

        Assert.Equal(l_Separator & "home" & l_Separator & "app" & l_Separator, l_Consumer.GetPath())
    End Sub
End Class
