''' <summary>
''' Translates a VB6 source file into VB.NET text by rewriting it line by line and character by
''' character. Main takes the path from the first argument and prints what VBNetRead returns.
''' VBNetRead grows a word one character at a time and checks it against a fixed set of VB6
''' keywords, properties and statements. It flushes the word to the output line on a match, a space
''' or an underscore, while Circle, Move, Print #, Input #, Open and Close scan the rest of the line
''' themselves and end the character loop. Per-line flags are reset on every line, but recorded
''' function names and input stream names persist so later calls and Close statements can be
''' rewritten.
''' </summary>
Module Module1

    ''' <summary>
    ''' Writes the VB.NET translation of the VB6 file named by the first argument to standard output.
    ''' </summary>
    Sub Main(args As String())
        ' Without an argument only the usage text is printed and no file is opened.
        If args.Length = 0 Then
            Console.WriteLine("Usage: Vb62VBNet FILE.bas")
            Return
        End If
        ' Write rather than WriteLine, because VBNetRead already ends every output line, the last
        ' one included, with CRLF.
        Console.Write(VBNetRead(args(0)))
    End Sub

    ''' <summary>
    ''' Returns the whole translated file as one string. Each input line yields one ProgArray entry,
    ''' which may itself hold several CRLF-separated lines (Circle, Move).
    ''' </summary>
    Function VBNetRead(InputFile As String) As String
        Dim buffer As String
        Dim currentChar1 As String
        Dim curWord As String
        Dim curOutLine As String
        Dim inPreFunction As Boolean
        Dim InFunction As Boolean
        Dim inSub As Boolean
        Dim inFormSubCall As Boolean
        Dim inUnload As Boolean
        ' Names of functions seen in Function lines, kept for the whole file so later calls can be
        ' wrapped in parentheses. It stays Nothing until the first ReDim Preserve.
        Dim FuncArray() As String = Nothing
        Dim ProgArray() As String = Nothing
        ' Names such as "streamhandler1" of streams opened For Input, searched by Close statements
        ' that have no "#".
        Dim StreamArray() As String = Nothing
        ' Each Last* counter is the highest filled index of its array, so -1 means the array is
        ' still empty.
        Dim LastFuncInFuncArray = -1
        Dim LastLineInProgArray = -1
        Dim LastStreamInStreamArray = -1
        ' Parenthesis depth while scanning Circle and Move arguments.
        Dim insideCall As Integer
        Dim argumentPos As Integer
        ' Holds indices 0 to 10 and is shared by Circle and Move. Each of them refills it from
        ' index 0 through curArg.
        Dim ArgsArray(10) As String
        Dim hmStr As String
        Dim hmStr2 As String
        Dim hmPos As Integer
        Dim objectName As String
        Dim curArg As Integer
        Dim TextFile As System.IO.StreamReader


        ' OpenTextFileReader comes from the Microsoft.VisualBasic FileIO namespace, and ReadLine
        ' returns each line without its terminator.
        TextFile = FileIO.FileSystem.OpenTextFileReader(InputFile)
        Do While Not TextFile.EndOfStream
            buffer = TextFile.ReadLine
            ' All flags are per line. Nothing set on one line, such as type renaming after
            ' Function, carries into the next line.
            curOutLine = ""
            curWord = ""
            inPreFunction = False
            InFunction = False
            inSub = False
            inFormSubCall = False
            inUnload = False

            ' Whole-line comments are copied verbatim, leading indentation included, and are never
            ' scanned for keywords.
            If Mid(Trim(buffer), 1, 1) = "'" Then
                curWord = buffer
            Else
                ' Several branches set ii to buffer.Length after consuming the rest of the line
                ' themselves. Changing the loop variable makes that the last pass.
                For ii = 1 To buffer.Length
                    currentChar1 = Mid(buffer, ii, 1)

                    ' curWord keeps growing until a match, a space or an underscore empties it. A
                    ' dot does not end a word, so "Label1.Caption" accumulates whole.
                    curWord = curWord & currentChar1

                    ' Only the first matching branch runs for each character, so "(byval " must be
                    ' tested before "byval ". Both forms drop ByVal, and "(ByVal x" becomes "(x".
                    If LCase(curWord) = "(byval " Then
                        curWord = "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf LCase(curWord) = "byval " Then
                        curWord = ""
                        curOutLine = curOutLine & curWord
                    ElseIf LCase(curWord) = "long" Then
                        If inPreFunction = True Then
                            curWord = "Integer"
                        End If
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf LCase(curWord) = "integer" Then
                        If inPreFunction = True Then
                            curWord = "Short"
                        End If
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf LCase(curWord) = "declare" Then
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inPreFunction = True
                    ElseIf LCase(curWord) = "function" Then
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        InFunction = True
                        inPreFunction = True
                    ElseIf LCase(curWord) = "sub" And Mid(buffer, ii + 1, 1) = " " Then
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inSub = True
                        inPreFunction = True
                    ElseIf Right(LCase(curWord), 8) = ".caption" Then
                        curWord = Mid(curWord, 1, curWord.Length - 8) & ".Text"
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf Right(LCase(curWord), 10) = ".alignment" Then
                        curWord = Mid(curWord, 1, curWord.Length - 10) & ".TextAlign"
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf LCase(curWord) = "app.path" Then
                        curOutLine = curOutLine & "Application.StartupPath"
                        curWord = ""
                    ElseIf LCase(curWord) = "(app.path" Then
                        curOutLine = curOutLine & "(Application.StartupPath"
                        curWord = ""
                    ElseIf Right(LCase(curWord), 8) = "app.path" Then
                        curOutLine = curOutLine & Mid(curWord, 1, curWord.Length - 8) & "Application.StartupPath"
                        curWord = ""
                    ElseIf LCase(curWord) = "unload " Then
                        curWord = ""
                        inUnload = True

                    ElseIf LCase(curWord) = "loadpicture" Then
                        curWord = ""
                        curOutLine = curOutLine & "Image.FromFile"
                    ElseIf LCase(curWord) = "vbleftbutton" Then
                        curWord = ""
                        curOutLine = curOutLine & "MouseButtons.Left"
                    ElseIf LCase(curWord) = "vbrightbutton" Then
                        curWord = ""
                        curOutLine = curOutLine & "MouseButtons.Right"
                    ElseIf LCase(Right(curWord, 8)) = ".additem" Then
                        curWord = Mid(curWord, 1, curWord.Length - 8) & ".Items.Add ("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True
                    ElseIf LCase(Right(curWord, 11)) = ".removeitem" Then
                        curWord = Mid(curWord, 1, curWord.Length - 11) & ".Items.Remove ("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True


                    ElseIf LCase(curWord) = "msgbox" Then
                        curWord = curWord & "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True
                    ElseIf LCase(curWord) = "inputbox" And Mid(buffer, ii + 1, 1) <> "(" Then
                        curWord = curWord & "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True
                    ElseIf LCase(curWord) = "mkdir" Then
                        curWord = curWord & "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True
                    ElseIf LCase(curWord) = "kill" Then
                        curWord = curWord & "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True
                    ElseIf LCase(curWord) = "filecopy" Then
                        curWord = curWord & "("
                        curOutLine = curOutLine & curWord
                        curWord = ""
                        inFormSubCall = True

                    ElseIf LCase(curWord) = "wend" Then
                        curWord = "End While"
                        curOutLine = curOutLine & curWord
                        curWord = ""
                    ElseIf LCase(curWord) = "circle" And (Mid(buffer, ii + 1, 1) = " " Or Mid(buffer, ii + 1, 1) = "(") Then
                        insideCall = 1
                        argumentPos = InStr(ii, buffer, "(", CompareMethod.Binary)
                        curWord = ""
                        curArg = -1
                        For jj = argumentPos + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            ' The scan starts just past the opening parenthesis at depth 1, so a
                            ' comma splits an argument only at odd depth. Commas inside a call
                            ' nested one deep stay in the argument.
                            If hmStr = "," And insideCall / 2 <> Int(insideCall / 2) Then
                                curArg = curArg + 1
                                curWord = Trim(curWord)
                                ' Drops the trailing comma from the collected argument.
                                ArgsArray(curArg) = Mid(curWord, 1, curWord.Length - 1)
                                curWord = ""
                            End If
                            If hmStr = "(" Then
                                insideCall = insideCall + 1
                            ElseIf hmStr = ")" Then
                                insideCall = insideCall - 1
                            End If
                            If insideCall = 0 Then
                                ii = jj
                                curArg = curArg + 1
                                ArgsArray(curArg) = Trim(Mid(curWord, 1, curWord.Length - 1))
                                curWord = ""
                                Exit For
                            End If
                        Next

                        ' Continues after the closing parenthesis, where ii was moved, and
                        ' collects the radius and any later arguments up to the end of the line.
                        For jj = ii + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            ' After the closing parenthesis the depth is back to 0, so here commas
                            ' split at even depth. The comma right after the parenthesis is
                            ' skipped because the trimmed word is only ",", and is dropped there.
                            If hmStr = "," And insideCall = Int(insideCall / 2) And Trim(curWord) <> "," Then
                                curArg = curArg + 1
                                curWord = Trim(curWord)
                                ArgsArray(curArg) = Trim(Mid(curWord, 1, curWord.Length - 1))
                                curWord = ""
                            ElseIf Trim(curWord) = "," Then
                                curWord = ""
                            End If
                            If hmStr = "(" Then
                                insideCall = insideCall + 1
                            ElseIf hmStr = ")" Then
                                insideCall = insideCall - 1
                            End If
                            If jj = buffer.Length Then
                                ii = jj
                                curArg = curArg + 1
                                ArgsArray(curArg) = Trim(curWord)
                                curWord = ""
                                Exit For
                            End If
                        Next

                        curWord = ""

                        ' The whole output line is replaced with three lines that always draw on
                        ' Form1 with a one-pixel black pen. "Circle (10, 20), 5" yields
                        ' DrawEllipse(New Pen(Color.Black, 1), 10, 20, 5, 5), so width and height
                        ' both come from the third argument, and later arguments are not emitted.
                        curOutLine = "Dim formGraphics As System.Drawing.Graphics" & vbCrLf
                        curOutLine = curOutLine & "formGraphics = Form1.CreateGraphics()" & vbCrLf
                        curOutLine = curOutLine & "formGraphics.DrawEllipse(New Pen(Color.Black, 1), " & ArgsArray(0).ToString & ", " & ArgsArray(1).ToString & ", " & ArgsArray(2).ToString & ", " & ArgsArray(2).ToString & ")"

                    ElseIf Right(LCase(curWord), 5) = ".move" Then
                        insideCall = 0
                        curArg = -1

                        'hier begint procedure om argumenten voor previous instruction te lezen
                        objectName = Mid(curWord, 1, curWord.Length - 5)
                        curWord = ""
                        ' Starts at ii + 2 to skip the space after Move. Commas split only at
                        ' depth 0, so commas inside nested calls stay in the argument.
                        For jj = ii + 2 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            If hmStr = "," And insideCall = Int(insideCall / 2) Then
                                curArg = curArg + 1
                                curWord = Trim(curWord)
                                ArgsArray(curArg) = Mid(curWord, 1, curWord.Length - 1)
                                curWord = ""
                            End If
                            If hmStr = "(" Then
                                insideCall = insideCall + 1
                            ElseIf hmStr = ")" Then
                                insideCall = insideCall - 1
                            End If
                            If jj = buffer.Length Then
                                ii = jj
                                curArg = curArg + 1
                                ArgsArray(curArg) = curWord
                                curWord = ""
                                Exit For
                            End If
                        Next
                        'hier eindigt de procedure tot het lezen van argumenten

                        'hier worden de protocol moves uitgezocht
                        curOutLine = curOutLine & objectName & ".Left = " & ArgsArray(0) & vbCrLf
                        curOutLine = curOutLine & objectName & ".Top = " & ArgsArray(1)

                    ElseIf Right(LCase(curWord), 6) = "print " Then
                        For jj = ii + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            If hmStr = "#" Then
                                argumentPos = InStr(jj, buffer, ",", CompareMethod.Binary)
                                If argumentPos = 0 Then argumentPos = buffer.Length + 1
                                hmStr = Mid(buffer, jj + 1, argumentPos - (jj + 1))
                                ' The file number is the text between "#" and the first comma, or
                                ' the end of the line, so "Print #1, total" becomes
                                ' "Streamhandler1.WriteLine( total)" and "Print #1" becomes
                                ' "Streamhandler1.WriteLine()". VB names are case-insensitive, so
                                ' this matches "streamhandler1" from Open. The whole output line is
                                ' replaced.
                                curWord = "Streamhandler" + hmStr + ".WriteLine(" + Mid(buffer, argumentPos + 1) + ")"
                                curOutLine = curWord
                                curWord = ""
                                ii = buffer.Length
                                Exit For
                            End If
                            If jj = buffer.Length Then
                                ii = jj
                                Exit For
                            End If
                        Next
                    ElseIf Right(LCase(curWord), 6) = "input " And countDoubleQuotes(buffer, ii) = 0 Then
                        For jj = ii + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            If hmStr = "#" Then
                                argumentPos = InStr(jj, buffer, ",", CompareMethod.Binary)
                                hmStr = Mid(buffer, jj + 1, argumentPos - (jj + 1))
                                hmStr2 = Trim(Mid(buffer, argumentPos + 1, buffer.Length - argumentPos))
                                ' Example: "Input #1, total" becomes "total=
                                ' Streamhandler1.ReadLine()", replacing the whole output line.
                                curWord = hmStr2 + "= Streamhandler" + hmStr + ".ReadLine()"
                                curOutLine = curWord
                                curWord = ""
                                ii = buffer.Length
                                Exit For
                            End If
                            If jj = buffer.Length Then
                                ii = jj
                                Exit For
                            End If
                        Next
                    ElseIf Right(LCase(curWord), 5) = "open " Then
                        ' The "Open" keyword is discarded, because a matched mode replaces it with
                        ' a Dim of a stream object.
                        curWord = ""
                        argumentPos = 0
                        For jj = ii + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            curWord = curWord & hmStr
                            ' Example: Open App.Path & "\data.txt" For Output As #2 becomes Dim
                            ' streamhandler2 As StreamWriter = New
                            ' StreamWriter(Application.StartupPath & "\data.txt").
                            If Right(LCase(curWord), 16) = " for output as #" Then
                                argumentPos = 1
                                hmStr = Mid(curWord, 1, curWord.Length - 16)
                                hmPos = InStr(1, LCase(hmStr), "app.path", CompareMethod.Binary)
                                ' Replaces only the first App.Path, found case-insensitively
                                ' through LCase. The Mid call keeps everything after its eight
                                ' characters.
                                If hmPos > 0 Then hmStr = Mid(hmStr, 1, hmPos - 1) & "Application.StartupPath" & Mid(hmStr, hmPos + 8, hmStr.Length - (hmPos + 7))
                                hmStr2 = Mid(buffer, jj + 1, buffer.Length - jj)
                                If argumentPos = 1 Then curWord = "Dim streamhandler" & hmStr2 & " As StreamWriter = New StreamWriter(" & hmStr & ")"
                                curOutLine = curOutLine & curWord
                                curWord = ""
                                ii = buffer.Length
                                Exit For
                            ElseIf Right(LCase(curWord), 15) = " for input as #" Then
                                argumentPos = 1
                                hmStr = Mid(curWord, 1, curWord.Length - 15)
                                hmPos = InStr(1, LCase(hmStr), "app.path", CompareMethod.Binary)
                                If hmPos > 0 Then hmStr = Mid(hmStr, 1, hmPos - 1) & "Application.StartupPath" & Mid(hmStr, hmPos + 8, hmStr.Length - (hmPos + 7))
                                hmStr2 = Trim(Mid(buffer, jj + 1, buffer.Length - jj))
                                If argumentPos = 1 Then
                                    curWord = "Dim streamhandler" & hmStr2 & " As StreamReader = New StreamReader(" & hmStr & ")"
                                    ' Only input streams are recorded, so a Close without "#" can
                                    ' find only these streams.
                                    LastStreamInStreamArray += 1
                                    ReDim Preserve StreamArray(LastStreamInStreamArray)
                                    StreamArray(LastStreamInStreamArray) = "streamhandler" & hmStr2
                                End If
                                curOutLine = curOutLine & curWord
                                curWord = ""
                                ii = buffer.Length
                                Exit For
                            End If
                            If jj = buffer.Length Then
                                ii = jj
                                Exit For
                            End If
                        Next
                    ElseIf LCase(curWord) = "close" Then
                        argumentPos = 0
                        For jj = ii + 1 To buffer.Length
                            hmStr = Mid(buffer, jj, 1)
                            If hmStr = "#" Then
                                curWord = "streamhandler" & Mid(buffer, jj + 1, buffer.Length - jj) & ".Close"
                                ii = buffer.Length
                                argumentPos = 1
                                Exit For
                            End If
                        Next
                        If argumentPos = 0 Then
                            ' With no "#", the text after Close is matched case-insensitively as a
                            ' substring of the recorded input stream names, and the first hit
                            ' wins. A bare "Close" or a text with no hit leaves "Close" in the
                            ' output as it is.
                            hmStr = Trim(Mid(buffer, ii + 1, buffer.Length - ii))
                            For jj = 0 To LastStreamInStreamArray
                                hmPos = (InStr(1, LCase(StreamArray(jj)), LCase(hmStr), CompareMethod.Binary))
                                If hmPos <> 0 And hmStr <> "" Then
                                    curWord = StreamArray(jj) & ".Close"
                                    ii = buffer.Length
                                    Exit For
                                End If
                            Next
                        End If
                        curOutLine = curOutLine & curWord
                        curWord = ""

                    ElseIf Right(LCase(curWord), 6) = "round(" Then

                        curOutLine = curOutLine & Mid(curWord, 1, curWord.Length - 6) & "Math.Round("
                        curWord = ""
                    End If

                    If currentChar1 = "." Then
                        ' Runs after the keyword chain, so only a word that is exactly "Me." is
                        ' redirected to Form1.
                        If LCase(curWord) = "me." Then
                            curWord = "Form1."
                            curOutLine = curOutLine & curWord
                            curWord = ""
                        End If
                    End If

                    ' An underscore flushes the word like a space. After Function or Sub it also
                    ' ends the Long and Integer renaming for the rest of that line, for example
                    ' inside an event name such as Command1_Click.
                    If currentChar1 = "_" Then
                        If InFunction = True Or inSub = True Then inPreFunction = False

                        curOutLine = curOutLine & curWord
                        curWord = ""

                    ElseIf currentChar1 = " " Then

                        ' The first non-blank word flushed after Function, up to any "(", is taken as
                        ' the function name and kept for the rest of the file. Sub names are never
                        ' recorded.
                        If InFunction = True Then
                            If Trim(curWord) <> "" Then
                                LastFuncInFuncArray += 1
                                ReDim Preserve FuncArray(LastFuncInFuncArray)
                                hmPos = InStr(curWord & "(", "(")
                                FuncArray(LastFuncInFuncArray) = Trim(Mid(curWord, 1, hmPos - 1))
                                InFunction = False
                            End If
                        Else
                            ' On later lines, a word equal to a recorded function name, ignoring
                            ' case, gets "(" and the line gets ")" at its end, so "DoIt 5" becomes
                            ' "DoIt (5)". An assignment such as "DoIt = 5" is left as it is.
                            For jj = 0 To LastFuncInFuncArray
                                If LCase(FuncArray(jj)) = LCase(Trim(curWord)) AndAlso Mid(Trim(Mid(buffer, ii)), 1, 1) <> "=" Then
                                    curWord = curWord & "("
                                    inFormSubCall = True
                                    Exit For
                                End If
                            Next
                        End If
                        curOutLine = curOutLine & curWord
                        curWord = ""

                    End If
                Next
            End If

            ' Flushes the last word, which had no trailing space or underscore to push it out.
            If curWord <> "" Then
                curOutLine = curOutLine & curWord
            End If

            ' Closes the parenthesis opened by AddItem, RemoveItem, MsgBox, InputBox, MkDir, Kill,
            ' FileCopy or a recorded function call.
            If inFormSubCall = True Then
                curOutLine = curOutLine & ")"
                inFormSubCall = False
            End If

            If inUnload = True Then
                ' "Unload Me" leaves "Me" as the last word, which becomes "Hide". Any other
                ' target gets ".Hide" appended, so "Unload Form2" becomes "Form2.Hide".
                If LCase(curWord) = "me" Then
                    curOutLine = Mid(curOutLine, 1, curOutLine.Length - 2)
                    curOutLine = curOutLine & "Hide"
                Else
                    curOutLine = curOutLine & ".Hide"
                End If
                inUnload = False
            End If

            ' ReDim Preserve grows the array by one element for each input line, so input and
            ' output line counts match.
            LastLineInProgArray += 1  'hier voeg ik regels eraan toe als LastLine = LastLine.
            ReDim Preserve ProgArray(LastLineInProgArray)
            ProgArray(LastLineInProgArray) = curOutLine
        Loop
        TextFile.Close()

        buffer = ""

        ' Joins the lines with CRLF after every line, including the last one.
        For ii = 0 To LastLineInProgArray
            buffer = buffer & ProgArray(ii) & vbCrLf
        Next

        VBNetRead = buffer

    End Function

    ''' <summary>
    ''' Counts double quotes from pos1 back to the start of the line, including pos1 itself. It
    ''' returns 0 for an even count, zero included, and 1 for an odd count, meaning the position
    ''' lies inside a string literal.
    ''' </summary>
    Private Function countDoubleQuotes(ByVal str1 As String, ByVal pos1 As Integer)
        Dim CharCount As Integer

        For i = pos1 To 1 Step -1
            If Mid(str1, i, 1) = ControlChars.Quote Then CharCount += 1
        Next

        If CharCount / 2 = Int(CharCount / 2) Then
            Return (0)
        Else
            Return (1)
        End If
    End Function
End Module
