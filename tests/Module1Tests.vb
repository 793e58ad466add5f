''' <summary>
''' Tests a line-by-line VB6-to-VB.NET translator through Module1.VBNetRead and Module1.Main by
''' writing VB6 text to temporary files. FromFile owns each file's lifetime, Translate joins the
''' input lines with CRLF and splits the output back into lines, and RunMain swaps Console.Out to
''' capture what Main prints. Every Fact compares exact strings, so spacing such as "MsgBox( " and
''' the case of generated names are part of the expected behaviour.
''' </summary>
Public Class Module1Tests

    ' Writes the text to a temp file, hands its path to run and returns what run gives.
    Private Shared Function FromFile(text As String, run As Func(Of String, String)) As String
        Dim path = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(path, text)
            Return run(path)
        Finally
            ' Deleting in Finally removes the file even when run throws, such as when an assertion
            ' inside run fails.
            IO.File.Delete(path)
        End Try
    End Function

    ' Translates the VB6 lines, written with CRLF ends, and returns the output lines.
    Private Shared Function Translate(ParamArray vb6Lines() As String) As String()
        ' Every line, the last included, gets a CRLF ending, the same form the first Fact feeds to
        ' Main.
        Dim output = FromFile(String.Join(vbCrLf, vb6Lines) & vbCrLf, AddressOf Module1.VBNetRead)
        Assert.EndsWith(vbCrLf, output)
        ' Dropping the last two characters before splitting avoids a trailing empty element: "a"
        ' CRLF "b" CRLF gives {"a", "b"}.
        Return Split(Mid(output, 1, output.Length - 2), vbCrLf)
    End Function

    ''' <summary>
    ''' Paired with FromFile, the temp path becomes Main's single argument and the printed
    ''' translation is returned.
    ''' </summary>
    Private Shared Function RunMain(ParamArray args() As String) As String
        Dim saved = Console.Out
        Dim captured As New IO.StringWriter()
        Console.SetOut(captured)
        Try
            Module1.Main(args)
        Finally
            ' Restoring the writer in Finally keeps later output out of the capture even when Main
            ' throws, as it does for a missing file.
            Console.SetOut(saved)
        End Try
        Return captured.ToString()
    End Function

    <Fact>
    Public Sub MainWritesTheTranslationOfTheFileItIsGiven()
        ' Main prints the same translation that VBNetRead returns: Long becomes Integer, ByVal is
        ' dropped, Caption becomes Text and MsgBox gains parentheses.
        Assert.Equal("Function Area (w As Integer) As Integer" & vbCrLf & "    Label1.Text = ""Hi""" & vbCrLf & "MsgBox( ""Done"")" & vbCrLf,
                     FromFile("Function Area (ByVal w As Long) As Long" & vbCrLf & "    Label1.Caption = ""Hi""" & vbCrLf & "MsgBox ""Done""" & vbCrLf, AddressOf RunMain))
        Assert.Equal("Usage: Vb62VBNet FILE.bas" & Environment.NewLine, RunMain())
        ' A new Guid name in the temp folder points to a file that does not exist, and the
        ' FileNotFoundException passes out of Main.
        Assert.Throws(Of IO.FileNotFoundException)(Sub() RunMain(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".bas")))
    End Sub

    <Fact>
    Public Sub HeadersMapLongAndIntegerAndDropByVal()
        ' Declare and Function headers map Long to Integer and Integer to Short, while the Sub
        ' header and the Dim line keep their types.
        Assert.Equal({"Private Declare Function GetTickCount Lib ""kernel32"" (dw_Flags As Integer) As Integer",
                      "Declare Sub Sleep Lib ""kernel32"" (ms As Short)",
                      "Function Area (w As Integer, h As Short) As Integer",
                      "Private Sub Command1_Click(n As Long)",
                      "Dim n As Long, k As Integer"},
                     Translate("Private Declare Function GetTickCount Lib ""kernel32"" (ByVal dw_Flags As Long) As Long",
                               "Declare Sub Sleep Lib ""kernel32"" (ByVal ms As Integer)",
                               "Function Area (ByVal w As Long, h As Integer) As Long",
                               "Private Sub Command1_Click(n As Long)",
                               "Dim n As Long, k As Integer"))
    End Sub

    <Fact>
    Public Sub WordsAreRewritten()
        ' An InputBox call that already has parentheses stays as it is, and a bare one gains "( ".
        ' Me becomes Form1, and Round becomes Math.Round.
        Assert.Equal({"    Label1.Text = ""Hi""",
                      "Label1.TextAlign = 2",
                      "Picture1.Picture = Image.FromFile(Application.StartupPath & ""\a.bmp"")",
                      "If Button = MouseButtons.Left Then x = (Application.StartupPath)",
                      "List1.Items.Add ( ""a"")",
                      "MsgBox( ""Hello"")",
                      "x = InputBox(""Name"")",
                      "y = InputBox( ""Name"")",
                      "End While",
                      "y=Math.Round(a, 2)",
                      "Form1.Hide"},
                     Translate("    Label1.Caption = ""Hi""",
                               "Label1.Alignment = 2",
                               "Picture1.Picture = LoadPicture(App.Path & ""\a.bmp"")",
                               "If Button = vbLeftButton Then x = (App.Path)",
                               "List1.AddItem ""a""",
                               "MsgBox ""Hello""",
                               "x = InputBox(""Name"")",
                               "y = InputBox ""Name""",
                               "Wend",
                               "y=Round(a, 2)",
                               "Me.Hide"))
    End Sub

    <Fact>
    Public Sub UnloadBecomesHide()
        ' "Unload Me" becomes a bare Hide with its indent kept, and any other name becomes
        ' Name.Hide.
        Assert.Equal({"    Hide", "Form2.Hide"}, Translate("    Unload Me", "Unload Form2"))
    End Sub

    <Fact>
    Public Sub CircleBecomesDrawEllipseWithTheRadiusTwice()
        Dim header = {"Dim formGraphics As System.Drawing.Graphics", "formGraphics = Form1.CreateGraphics()"}
        ' The header pair comes before each Circle, and the radius 30 is passed as both width and
        ' height. A colour argument and the indent are dropped, and a nested call such as Max(a,
        ' b) stays whole as the x argument.
        Assert.Equal({"circleCount = 5"}.Concat(header).Concat({"formGraphics.DrawEllipse(New Pen(Color.Black, 1), 10, 20, 30, 30)"}).
                     Concat(header).Concat({"formGraphics.DrawEllipse(New Pen(Color.Black, 1), 10, 20, 30, 30)"}).
                     Concat(header).Concat({"formGraphics.DrawEllipse(New Pen(Color.Black, 1), Max(a, b), 20, 30, 30)"}),
                     Translate("circleCount = 5", "Circle (10, 20), 30", "    Circle (10, 20), 30, vbRed", "Circle (Max(a, b), 20), 30"))
    End Sub

    <Fact>
    Public Sub MoveBecomesLeftAndTop()
        ' Only Left and Top are written, so the width argument 30 is lost. The indent stays only
        ' on the first line.
        Assert.Equal({"    Picture1.Left = Max(a, b)", "Picture1.Top = 20"}, Translate("    Picture1.Move Max(a, b), 20, 30"))
    End Sub

    <Fact>
    Public Sub FileStatementsUseStreamHandlers()
        ' "#12" becomes streamhandler12, with a capital S after Print and Input. A bare Print
        ' writes WriteLine(), Close lowercases the handler name, and "Close other" without # is
        ' left alone.
        Assert.Equal({"    Dim streamhandler1 As StreamReader = New StreamReader(Application.StartupPath & ""\a.txt"")",
                      "Dim streamhandler12 As StreamWriter = New StreamWriter(""b.txt"")",
                      "Streamhandler12.WriteLine( total)",
                      "Streamhandler12.WriteLine()",
                      "name= Streamhandler1.ReadLine()",
                      "streamhandler12.Close",
                      "streamhandlerfnum.Close",
                      "streamhandler1.Close",
                      "Close other"},
                     Translate("    Open App.Path & ""\a.txt"" For Input As #1",
                               "Open ""b.txt"" For Output As #12",
                               "Print #12, total",
                               "Print #12",
                               "Input #1, name",
                               "Close #12",
                               "Close #fnum",
                               "Close StreamHandler1",
                               "Close other"))
    End Sub

    <Fact>
    Public Sub RecordedFunctionNameWrapsLaterCalls()
        ' Recorded names match calls without regard to case, so "doit 5" becomes "doit (5)".
        ' "DoItNow 5" and the assignment "Area = w * 2" are not wrapped. With no space before "(",
        ' the header keeps ByVal.
        Assert.Equal({"Function DoIt (n As Integer)", "doit (5)", "DoItNow 5", "Function Area(ByVal w As Integer)", "    Area = w * 2", "area (5)"},
                     Translate("Function DoIt (n As Long)", "doit 5", "DoItNow 5", "Function Area(ByVal w As Long)", "    Area = w * 2", "area 5"))
    End Sub

    <Fact>
    Public Sub TextOutsideTheRulesIsKept()
        ' Keywords inside comments, strings or longer identifiers such as userinput trigger no
        ' rule.
        Dim lines = {"    ' Label1.Caption = MsgBox input here",
                     "s = ""read input here""",
                     "Debug.Print x",
                     "Dim userinput As String",
                     "x = 1 ' read input here"}
        Assert.Equal(lines, Translate(lines))
        ' Within a string, "print" is not treated as a Print statement.
        Assert.Equal({"MsgBox( ""Please print this"")"}, Translate("MsgBox ""Please print this"""))
    End Sub

    <Fact>
    Public Sub EmptyFileGivesEmptyText()
        ' This calls FromFile directly because an empty result would fail the CRLF check inside
        ' Translate.
        Assert.Equal("", FromFile("", AddressOf Module1.VBNetRead))
    End Sub

End Class
