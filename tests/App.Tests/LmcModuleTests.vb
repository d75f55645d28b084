' Drives the Visual Basic simulator through its window: Main is started once, buttons are pressed
' on the window's thread as a user's clicks are, and the boxes are read back.
Public Class LmcModuleTests

    ''' <summary>
    ''' The module is found by name through reflection, so the tests can reach its private Shared
    ''' fields without a reference to them at compile time.
    ''' </summary>
    Private Shared ReadOnly program As Type = Assembly.Load("App").GetType("lmc.lmcModule")
    ''' <summary>
    ''' Shared initialisers run in the order they are written, so Start has run Main, and filled the
    ''' fields that Ram reads, before startRam is taken; the message is captured before any test
    ''' presses a button, so the order the tests run in does not change it.
    ''' </summary>
    Private Shared ReadOnly startMessage As String = Start()
    Private Shared ReadOnly startRam As String = Ram(100)

    ' Started beside src/Resources, as the README starts it.
    Private Shared Function Start() As String
        ' ChDir sets the process's working directory, so any relative file name the program opens,
        ' such as the image the start test expects to be loaded, is looked up from there.
        ChDir(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "bin"))
        ' Invoking the entry point with no arguments works only for a Main that takes none; Main
        ' returns while the window's own thread keeps the program alive for the tests.
        program.Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Return Box("messageBox")
    End Function

    Private Shared ReadOnly Property Window As Form
        Get
            ' The simulator's window is taken as the first open form; a file dialog opened later
            ' by a handler is looked for apart from it in Answer.
            Return Application.OpenForms(0)
        End Get
    End Property

    Private Shared Function Field(Of T)(name As String) As T
        ' GetField gives Nothing for a name that is not a private Shared field of the module, so a
        ' misspelled name fails here with a NullReferenceException.
        Return CType(program.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), T)
    End Function

    Private Shared Function Field(name As String) As Primitive
        Return Field(Of Primitive)(name)
    End Function

    Private Shared Function Box(name As String) As String
        ' The field holds the name the stub gave the box when it was added; GetTextBoxText reads
        ' it on the window's thread and gives its lines joined by CR LF.
        Return Controls.GetTextBoxText(Field(name))
    End Function

    Private Shared Function Ram(count As Integer) As String
        Dim boxes As New List(Of String)
        For k As Integer = 0 To count - 1
            ' The ram field holds one text box name per address, indexed from 0, so cell k's box
            ' is read by the integer k widened to a Primitive key.
            boxes.Add(Controls.GetTextBoxText(Field("ram")(k)))
        Next
        Return String.Join(" ", boxes)
    End Function

    Private Shared Function Button(caption As String) As Button
        ' Captions must match exactly, spaces included, as in " RUN "; First throws when no button
        ' has the caption, and callers run this inside Window.Invoke.
        Return Window.Controls.OfType(Of Button)().First(Function(b) b.Text = caption)
    End Function

    Private Shared Function Shown(caption As String) As Boolean
        ' Invoke gives back an Object, hence the CBool.
        Return CBool(Window.Invoke(Function() Button(caption).Visible))
    End Function

    ' Clicks as a user does, one click at a time: the button takes the focus (and a text box's
    ' caret goes) before its handler runs on a thread of its own.
    Private Shared Sub Press(ParamArray captions As String())
        For Each caption In captions
            Window.Invoke(Sub()
                              Button(caption).Focus()
                              ' PerformClick does nothing for a button that is hidden or cannot be
                              ' selected, and otherwise the stub raises the handler on a new
                              ' thread and returns, so Press does not wait for the handler to
                              ' finish.
                              Button(caption).PerformClick()
                          End Sub)
            ' The pause keeps clicks in order (five keys take 1.5 seconds); checks that need the
            ' handler's result still go through Eventually or Await.
            Thread.Sleep(300)
        Next
    End Sub

    ' Waits for a handler to bring the window to the state that is checked.
    Private Shared Sub Eventually(check As Func(Of Boolean))
        ' The state is polled every 20 ms for up to 10 seconds, about 500 checks, before the test
        ' fails.
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not check() AndAlso Date.Now < until
            Thread.Sleep(20)
        End While
        ' Checking once more after the loop lets a state reached right at the deadline pass.
        Assert.True(check())
    End Sub

    Private Shared Sub Await(expected As String, actual As Func(Of String))
        Eventually(Function() actual() = expected)
        Assert.Equal(expected, actual())
    End Sub

    ' Stops any run, types the lines into the program box (a typed line break reads as LF) and
    ' assembles them.
    Private Shared Sub Assemble(ParamArray lines As String())
        ' STOP is shown only while a run is going, so it is pressed only then, and RUN must be
        ' back before the program is replaced.
        If Shown("STOP") Then Press("STOP")
        Eventually(Function() Shown(" RUN "))
        ' Setting Text directly skips SetTextBoxText, so the LF breaks reach the program box
        ' unchanged.
        Window.Invoke(Sub() Window.Controls(Field("program").ToString()).Text = String.Join(vbLf, lines))
        ' RESET clears the output box, so waiting for it to be empty waits until RESET's handler
        ' has finished.
        Press("ASSEMBLE CODE INTO RAM ", "RESET")
        Await("", Function() Box("outputBox"))
    End Sub

    Private Shared Sub Run(ParamArray keys As String())
        ' With no keys, Press(keys) does nothing, so Run() just starts the program.
        Press(" RUN ")
        Press(keys)
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowWithItsBoxesAndMessage()
        Assert.Equal("Load/edit a program then COMPILE & LOAD into RAM", startMessage)
        Assert.Equal("Little Man Computer - CPU simulator v3.3", Window.Text)
        Assert.Equal(New Drawing.Size(880, 540), Window.ClientSize)
        Assert.Equal(Drawing.Color.LightBlue.ToArgb(), Window.BackColor.ToArgb())
        Assert.Equal(String.Join(" ", Enumerable.Repeat("0", 100)), startRam)
        Assert.Equal(10, Window.Controls.OfType(Of Button)().Count(Function(b) b.Text.Length = 1 AndAlso Char.IsDigit(b.Text(0))))
        Assert.NotNull(Window.Controls.OfType(Of PictureBox)().Single().Image)
    End Sub

    <Fact>
    Public Sub AssembleWritesEachCodeAndTheListing()
        Assemble("INP", "OUT", "HLT")
        ' INP assembles to 901, OUT to 902 and HLT to 0, one cell per line from address 0.
        Assert.Equal("901 902 0", Ram(3))
        Assert.Equal("0 INP" & vbCrLf & "1 OUT" & vbCrLf & "2 HLT" & vbCrLf, Box("codeDisplay"))
        Assemble(Enumerable.Repeat("OUT", 101).ToArray())
        Await(String.Join(" ", Enumerable.Repeat("902", 100)), Function() Ram(100))
        Assert.EndsWith("99 OUT" & vbCrLf, Box("codeDisplay"))
    End Sub

    <Fact>
    Public Sub AssembleGivesLabelsTheirLineNumberAsTwoDigits()
        Assemble("  start LDA  x ", "", "ADD x", "SUB x", "STA x", "BRA start", "BRZ start", "BRP end", "end HLT", "x DAT -25", "y DAT", "z DAT 5 9")
        ' The blank line takes no address, so x lands at 8: LDA x gives 5 and 08, 508; BRP end
        ' gives 807; y DAT gives 0; and the 9 after DAT 5 is not stored.
        Assert.Equal("508 108 208 308 600 700 807 0 -25 0 5", Ram(11))
        Assert.StartsWith("0 LDA 8" & vbCrLf & "1 ADD 8", Box("codeDisplay"))
        Assert.Contains("8 DAT -25" & vbCrLf & "9 DAT 0" & vbCrLf & "10 DAT 5", Box("codeDisplay"))
    End Sub

    <Theory>
    <InlineData("JMP x", "OppCode" & vbCrLf & "not" & vbCrLf & "known")>
    <InlineData("LDA nowhere", "Label" & vbCrLf & "not" & vbCrLf & "found")>
    <InlineData("x DAT 1000", "INPUT must" & vbCrLf & "be between" & vbCrLf & "-999 and 999")>
    Public Sub AssembleStopsAtAnErrorKeepingTheLinesBefore(line As String, message As String)
        Assemble("OUT", line, "INP", "x DAT 1")
        ' OUT is assembled into cell 0, the faulty line at 1 stops assembly, and the cells after
        ' it stay 0.
        Assert.Equal("902 0 0", Ram(3))
        Assert.Equal("0 OUT" & vbCrLf & "<ERROR!" & vbCrLf & vbCrLf & message, Box("codeDisplay"))
    End Sub

    <Fact>
    Public Sub RunTakesKeypadInputAndOutputsIt()
        ' The program outputs the first input minus the second, or the second minus the first when
        ' that is negative: with 7 and 42, BRP is not taken and 42 - 7 = 35 is output.
        Assemble("INP", "STA a", "INP", "STA b", "LDA a", "SUB b", "BRP pos", "LDA b", "SUB a", "pos OUT", "HLT", "a DAT", "b DAT")
        Run("7", "Enter", "4", "2", "Enter")
        Await("35" & vbCrLf, Function() Box("outputBox"))
        ' HLT is at address 10, and the counter is expected to be left showing 10 there.
        Await("10", Function() Box("pCounterBox"))
        Assert.Equal("901 311 901 312 511 212 809 512 211 902 0 7 42", Ram(13))
    End Sub

    <Fact>
    Public Sub StepWaitsAtInpUntilEnterLoadsTheValue()
        Assemble("INP", "OUT", "HLT")
        Press("STEP", "STEP")
        ' At INP the counter stays at 0 however often STEP is pressed, until Enter gives a value.
        Assert.Equal("0", Box("pCounterBox"))
        Press("5", "Enter")
        Await("INPUT value loaded into the accumulator, STEP to continue", Function() Box("messageBox"))
        Press("STEP", "STEP")
        Await("5" & vbCrLf, Function() Box("outputBox"))
    End Sub

    <Fact>
    Public Sub KeypadKeepsThreeDigitsNoLeadingZerosAndASign()
        Assemble("INP", "OUT", "HLT")
        ' Leading zeros are dropped and a fourth digit is ignored, so 0, 0, 7, 1, 2, 9 give "712".
        Run("0", "0", "7", "1", "2", "9")
        Assert.Equal("712", Box("inputBox"))
        Press("-")
        Assert.Equal("-712", Box("inputBox"))
        Press("3", "C")
        Await("-71", Function() Box("inputBox"))
        ' A second minus does not toggle the sign back, so "-71" stays.
        Press("-", "-")
        Assert.Equal("-71", Box("inputBox"))
        Press("C", "C")
        Await("", Function() Box("inputBox"))
        Press("-", "C")
        Assert.Equal("", Box("inputBox"))
        Press("5", "-", "C")
        Await("", Function() Box("inputBox"))
        Press("0", "-", "Enter")
        Await("0" & vbCrLf, Function() Box("outputBox"))
    End Sub

    <Theory>
    <InlineData("999", "ADD", "1", "-999")>
    <InlineData("-999", "SUB", "1", "999")>
    Public Sub AddAndSubWrapAround(first As String, operation As String, second As String, expected As String)
        ' 999 + 1 is expected to wrap to -999, and -999 - 1 to 999.
        Assemble("LDA a", operation & " b", "OUT", "HLT", "a DAT " & first, "b DAT " & second)
        Run()
        Await(expected & vbCrLf, Function() Box("outputBox"))
    End Sub

    <Theory>
    <InlineData("BRZ", "0", "3")>
    <InlineData("BRZ", "1", "2")>
    <InlineData("BRP", "0", "3")>
    <InlineData("BRP", "-1", "2")>
    Public Sub BranchesTakenOrNot(branch As String, value As String, expectedCounter As String)
        ' A counter of 3 means the branch was taken to "b HLT"; 2 means it fell through to the HLT
        ' at 2; BRP taken on 0 shows that zero counts as positive.
        Assemble("LDA a", branch & " b", "HLT", "b HLT", "a DAT " & value)
        Run()
        Await(expectedCounter, Function() Box("pCounterBox"))
    End Sub

    <Fact>
    Public Sub StepRunsOneInstructionPerClick()
        Assemble("LDA a", "OUT", "HLT", "a DAT 9")
        Press("STEP")
        Await("9", Function() Box("accumulatorBox"))
        Assert.Equal("1", Box("pCounterBox"))
        Assert.Equal("", Box("outputBox"))
        Press("STEP")
        Await("9" & vbCrLf, Function() Box("outputBox"))
        Assert.Equal("2", Box("pCounterBox"))
        ' BRA at 0 jumps to last at 99 (98 HLTs fill 1 to 98); OUT there outputs the accumulator's
        ' 0, and the counter goes from 99 to 0.
        Assemble(New String() {"BRA last"}.Concat(Enumerable.Repeat("HLT", 98)).Concat({"last OUT"}).ToArray())
        Press("STEP", "STEP")
        Await("0" & vbCrLf, Function() Box("outputBox"))
        Await("0", Function() Box("pCounterBox"))
    End Sub

    <Fact>
    Public Sub StopEndsTheRunAndBringsTheButtonsBack()
        Assemble("INP", "HLT")
        Run()
        Eventually(Function() Shown("STOP") AndAlso Not Shown(" RUN "))
        Press("STOP")
        ' The module's private Boolean fields are read directly, to check that the run has ended
        ' and not just that the buttons changed.
        Eventually(Function() Field(Of Boolean)("halt") AndAlso Not Field(Of Boolean)("running"))
        Assert.True(Shown(" RUN ") AndAlso Shown("STEP") AndAlso Shown("LOAD") AndAlso Not Shown("STOP"))
    End Sub

    <Fact>
    Public Sub ResetMovesTheCounterToZeroAndClearsTheOutput()
        Assemble("OUT", "OUT", "HLT")
        Run()
        Await("0" & vbCrLf & "0" & vbCrLf, Function() Box("outputBox"))
        Press("STOP", "RESET")
        Await("", Function() Box("outputBox"))
        Assert.Equal("0", Box("pCounterBox"))
    End Sub

    <Fact>
    Public Sub UExplainsTheInstructionAtTheCounter()
        Assemble("OUT", "LDA a", "a DAT 3")
        ' STEP runs OUT at 0, so U explains LDA a at 1, a being at address 2.
        Press("STEP", "U")
        Await("5=LOAD into accumulator the contents of RAM address 2", Function() Box("messageBox"))
    End Sub

    <Fact>
    Public Sub SaveThenLoadTheProgramThroughTheDialogs()
        Dim file As String = Path.Combine(Path.GetTempPath(), "lmc-vb-test.txt")
        ' Deleting first keeps a file left by an earlier run from passing the Exists check.
        IO.File.Delete(file)
        Assemble("INP", "HLT")
        Answer(file, "Save", "SAVE")
        ' The lines typed with LF are expected in the file joined by CR LF.
        Eventually(Function() IO.File.Exists(file) AndAlso IO.File.ReadAllText(file) = "INP" & vbCrLf & "HLT")
        Assemble("OUT")
        Answer(file, "Open", "LOAD")
        Await("INP" & vbCrLf & "HLT", Function() Box("program"))
    End Sub

    ' Presses the button, then answers the file dialog that its handler opens with the file, the
    ' dialog's button taking the focus from the file name box as a click does.
    Private Shared Sub Answer(file As String, dialogButton As String, caption As String)
        Press(caption)
        Dim dialog As Form = Nothing
        Eventually(Function()
                       ' The dialog is the first visible form other than the window; it runs on
                       ' the click handler's own thread, so it is driven through dialog.Invoke.
                       dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot Window AndAlso f.Visible)
                       Return dialog IsNot Nothing
                   End Function)
        dialog.Invoke(Sub()
                          ' The file name box is the dialog's ComboBox in DropDown style, and the
                          ' dialog's button is found by its caption, "Save" or "Open".
                          dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                          Dim button As Button = dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = dialogButton)
                          button.Focus()
                          button.PerformClick()
                      End Sub)
    End Sub

End Class
