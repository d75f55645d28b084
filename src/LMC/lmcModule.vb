Imports Microsoft.SmallBasic.Library

Namespace lmc

Module lmcModule


    'Little Man Computer CPU simulator

    Dim program As Primitive
    Dim codeDisplay, outputBox, inputBox As Primitive
    Dim pCounterBox, instRegisterBox, addrRegisterBox, accumulatorBox, messageBox, codeNumber As Primitive
    Dim compileButton, runButton, stepButton, stopButton, updateButton As Primitive
    Dim pCounter As Primitive
    Dim lastButton As Primitive
    Dim loadButton, saveButton, resetButton As Primitive

    Dim ram, button, buttonClear, buttonEnter As Primitive

    Dim buttonNegative, buttonText, buttonCode, inoutText As Primitive
    Dim pc_marker As Primitive

    Dim instructionCode(15), instructionTxt(15), instructionCodeText(15) As String
    Dim wordText(99, 3) As String
    Dim fileLoadDlg As OpenFileDialog = New OpenFileDialog
    Dim fileSaveDlg As SaveFileDialog = New SaveFileDialog
    Dim rowText, RAMtext As String
    Dim validCode, validLabel, codeError, label, inputEntered As Boolean
    Dim stepOn As Boolean
    Dim displayAddress, halt, running, negative As Boolean
    Dim address, addressText, ramAddressText, oppText As String
    Dim oppCodeText, letterText, inputText, tempLetterText As String
    Dim errorMessage As String
    Dim oppCode, programLength, letterCode, inputX, inputY As Integer
    Dim oppCodePosition, position, foundText, offset, labelPosition As Integer
    Dim x, y, yj, lineCount, wordCount, n, r, yp, xp, ypCounter, xpCounter, pLength, multiply, total, negativeDat As Integer
    Dim inputLength, accumulator, addressNumber As Integer
    Dim file, tempProgramText, testText, tempWordText, storedWord, finalCode As String
    Dim programText, messageText, outputText As String
    Dim accumulatorText As String

    <STAThread()>
    Sub Main()

        '   initialize variables
        GraphicsWindow.BackgroundColor = "lightblue"
        GraphicsWindow.Width = 880
        GraphicsWindow.Height = 540
        GraphicsWindow.CanResize = 0
        GraphicsWindow.BrushColor = "Darkred"
        GraphicsWindow.Top = 50
        GraphicsWindow.Title = "Little Man Computer - CPU simulator v3.3"
        GraphicsWindow.Left = 50
        GraphicsWindow.FontSize = 12
        GraphicsWindow.FontName = "Arial"

        inputX = 308 'position of calculator
        inputY = 430 'position of calculator

        GraphicsWindow.DrawImage(CurDir() & "\..\Resources\lmc_graphic.png", 0, 0)

        pc_marker = Shapes.AddImage(CurDir() & "\..\Resources\pc_marker.png")
        Shapes.Move(pc_marker, 479, 46)

        GraphicsWindow.Show()

        program = Controls.AddMultiLineTextBox(9, 42)
        Controls.SetSize(program, 174, 434)

        codeDisplay = Controls.AddMultiLineTextBox(194, 42)
        Controls.SetSize(codeDisplay, 93, 434)

        outputBox = Controls.AddMultiLineTextBox(310, 30)
        Controls.SetSize(outputBox, 58, 115)

        inputBox = Controls.AddTextBox(inputX + 8, inputY - 23)
        Controls.SetSize(inputBox, 45, 20)

        pCounterBox = Controls.AddTextBox(308, 206)
        Controls.SetSize(pCounterBox, 30, 20)

        instRegisterBox = Controls.AddTextBox(308, 248)
        Controls.SetSize(instRegisterBox, 30, 20)

        addrRegisterBox = Controls.AddTextBox(374, 280)
        Controls.SetSize(addrRegisterBox, 30, 20)

        accumulatorBox = Controls.AddTextBox(346, 338)
        Controls.SetSize(accumulatorBox, 40, 20)

        messageBox = Controls.AddTextBox(486, 481)
        Controls.SetSize(messageBox, 384, 22)

        instructionSet()
        positionRam()
        resetRAM()
        calcButtons()

        codeNumber = 11 'display startup message using messageBox
        message()

        compileButton = Controls.AddButton("ASSEMBLE CODE INTO RAM ", 6, 485)
        resetButton = Controls.AddButton("RESET", 6, 515)
        runButton = Controls.AddButton(" RUN ", 195, 485)
        loadButton = Controls.AddButton("LOAD", 92, 515)
        saveButton = Controls.AddButton("SAVE", 142, 515)
        stepButton = Controls.AddButton("STEP", 245, 485)
        stopButton = Controls.AddButton("STOP", 195, 485)
        Controls.HideControl(stopButton)

        updateButton = Controls.AddButton("U", 423, 488)
        Controls.SetSize(updateButton, 24, 27)

        accumulator = 0
        pCounter = 0
        running = False 'flags that code not running

        Controls.SetTextBoxText(accumulatorBox, accumulator)
        Controls.SetTextBoxText(pCounterBox, pCounter)

        ' The handler is added last so every button it compares against already exists.
        AddHandler Controls.ButtonClicked, AddressOf checkButton
    End Sub


    Sub checkButton()
        lastButton = Controls.LastClickedButton

        If lastButton = compileButton Then   'Lets apply the assemblycode button.
            Controls.HideControl(stopButton)
            running = False
            stripErrors()
            compile()

        ElseIf lastButton = resetButton Then 'lets RESET
            pCounter = 0
            updatePC()
            resetOutput()

        ElseIf lastButton = runButton Then   'lets RUN
            Controls.HideControl(stepButton)
            Controls.HideControl(runButton)
            Controls.HideControl(compileButton)
            Controls.HideControl(resetButton)
            Controls.ShowControl(stopButton)
            Controls.HideControl(loadButton)
            Controls.HideControl(saveButton)
            running = True
            ' RUN starts from a zero accumulator, while STEP keeps the current one.
            accumulator = 0
            stepOn = False
            Controls.SetTextBoxText(outputBox, outputText)
            inputText = ""
            Controls.SetTextBoxText(inputBox, inputText)
            run()

        ElseIf lastButton = stepButton Then  'lets STEP
            running = True
            Controls.HideControl(runButton)
            stepOn = True
            Controls.ShowControl(stopButton)
            Controls.HideControl(compileButton)
            Controls.HideControl(resetButton)
            Controls.HideControl(runButton)
            Controls.HideControl(loadButton)
            Controls.HideControl(saveButton)
            run()

        ElseIf lastButton = stopButton Then  'lets STOP
            halt = True
            running = False
            codeNumber = 14
            message()
            Controls.HideControl(stopButton)
            Controls.ShowControl(compileButton)
            Controls.ShowControl(resetButton)
            Controls.ShowControl(loadButton)
            Controls.ShowControl(saveButton)
            Controls.ShowControl(stepButton)
            Controls.ShowControl(runButton)

        ElseIf lastButton = updateButton Then  'lets UPDATE
            ' Shows the explanation of the cell at the counter without executing it.
            codeNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 1, 1) * 1 'grab code number & address number
            addressNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 2, 2) * 1

            message()

        ElseIf codeNumber = 9 And running Then  'if we have entered INP then CHECK INPUT
            checkInput()

        ElseIf lastButton = loadButton Then
            running = False
            loadFile() 'load file from filestore

        ElseIf lastButton = saveButton Then
            running = False
            saveFile() 'save file to filestore

        End If

    End Sub


    Sub positionRam()
        x = 472 'Position of RAM Boxes X and Y.
        y = 60
        yj = 1
        For k As Integer = 0 To 99
            ram(k) = Controls.AddTextBox(x, y)
            Controls.SetSize(ram(k), 35, 22)
            x = x + 37
            yj = yj + 1

            ' Ten boxes per row, 37 px apart; rows are 42 px apart, matching the marker movement
            ' in updatePC.
            If yj = 11 Then 'RAM display has 10 coloumns.
                yj = 1
                y = y + 42
                x = 472
            End If

        Next

    End Sub

    Sub instructionSet()

        'Initialize instructionCode Array 
        instructionCode(0) = "HLT"
        instructionTxt(0) = "HALT instruction - processor Stopped"
        instructionCodeText(0) = "0"

        instructionCode(1) = "ADD"
        instructionTxt(1) = "ADD to accumulator the contents of RAM address "
        instructionCodeText(1) = "1"

        instructionCode(2) = "SUB"
        instructionTxt(2) = "SUBTRACT from accumulator the contents of RAM address "
        instructionCodeText(2) = "2"

        instructionCode(3) = "STA"
        instructionTxt(3) = "STORE accumulator contents at RAM address "
        instructionCodeText(3) = "3"

        instructionCode(5) = "LDA"
        instructionTxt(5) = "LOAD into accumulator the contents of RAM address "
        instructionCodeText(5) = "5"

        instructionCode(6) = "BRA"
        instructionTxt(6) = "BRANCH to RAM address "
        instructionCodeText(6) = "6"

        instructionCode(7) = "BRZ"
        instructionTxt(7) = "BRANCH (if accumulator = zero) to RAM address "
        instructionCodeText(7) = "7"

        instructionCode(8) = "BRP"
        instructionTxt(8) = "BRANCH (if accumulator = zero/positive) to RAM address "
        instructionCodeText(8) = "8"

        instructionCode(9) = "INP"
        instructionTxt(9) = "INPUT/OUTPUT: 01=INPUT a value into the accumulator"
        instructionCodeText(9) = "9"

        ' OUT is listed at index 4 for its text, but it assembles to digit 9.
        instructionCode(4) = "OUT"
        instructionTxt(4) = "INPUT/OUTPUT: 02=OUTPUT the value in the accumulator"

        instructionCodeText(4) = "9"

        '  OTHER MISC CODES
        instructionCode(10) = "DAT"
        instructionCodeText(10) = "0"

        instructionTxt(11) = "Load/edit a program then COMPILE & LOAD into RAM"
        instructionTxt(13) = "INPUT value loaded into the accumulator, STEP to continue"
        instructionTxt(14) = "Execution terminated by user"
        instructionTxt(15) = "ERROR: Unknown OPPCODE 4 - click STOP for further options"

    End Sub

    Sub compile()

        'BLANK the WORDTEXT ARRAY
        For row As Integer = 0 To 99
            For col As Integer = 1 To 3
                wordText(row, col) = ""
            Next
        Next

        'CHECK LENGTH OF CODE IN TEXT INPUT

        pLength = Text.GetLength(programText)

        '  seperate the contents of the program text into words and store
        '  each word in a 2D array.
        '  each row indexed by the line number find each word on the line

        lineCount = 0
        wordCount = 1
        tempWordText = ""

        For p As Integer = 1 To pLength

            letterText = Text.GetSubText(programText, p, 1)
            letterCode = Asc(letterText)

            ' A line holds at most three words: label, opcode, operand. Once three are stored,
            ' further spaces are ignored and letters keep building one word until the line ends.
            If letterText = "~" Then              '  searches for a space in the input stream
                '                                '  if a space exists then the word starts again.

                If wordCount < 4 Then
                    wordText(lineCount, wordCount) = tempWordText
                    storedWord = wordText(lineCount, 3)
                    tempWordText = ""
                    wordCount = wordCount + 1
                End If

            ElseIf letterText = "}" Then

                ' More than three words on a line: the third word was kept in storedWord, so words
                ' four and on are discarded. Example: "A B C D" keeps A, B, C.
                If wordCount > 3 Then
                    wordCount = 3
                    tempWordText = storedWord
                End If

                wordText(lineCount, wordCount) = tempWordText
                tempWordText = ""
                lineCount = lineCount + 1
                wordCount = 1
                If lineCount > 99 Then Exit For 'the word table holds lines 0 to 99

            ElseIf letterCode > 32 Then
                tempWordText = tempWordText + letterText   'putting words into the array(to be examined in checkline)

            End If
        Next

        '  Words have been seperated by spaces and record
        '  stored in wordText array at row=lineCount.
        '  Processing starts here

        resetRAM() 'Ram blank'
        finalCode = ""

        'Check to see if the user has gone over line 99
        If lineCount > 100 Then
            lineCount = 100

        End If

        r = 0
        codeError = False

        While r < lineCount And Not codeError

            '_______________________________________________________________________________________________________
            'FOR THE NEXT LINE 

            addressText = "" 'the address number of the label on the current line
            ramAddressText = "" 'label address as written into RAM
            oppCode = 0 'identifer(integer) for which code is being processed
            oppText = "" 'Identifyer(string) for which code is being processed
            validCode = False
            validLabel = False
            rowText = "" 'Text for the assembled row display.
            RAMtext = "" 'input field relative to RAM address.

            ' Opcodes are looked for in words 1 and 2, and a match in word 2 wins. A word before
            ' the opcode is the line's label. Matching is case-sensitive, so "add" is not found.
            For i As Integer = 1 To 2 '  searching for a text instruction

                If wordText(r, i) <> "" Then
                    For j As Integer = 0 To 10
                        If wordText(r, i) = instructionCode(j) Then 'are we looking at a textcode?
                            ' Index 10 is DAT, so it is included in this search.
                            oppText = instructionCode(j) 'then will change the name of the code displayed.
                            oppCode = j 'Set oppcode from original text to integer(0-10)
                            oppCodeText = instructionCodeText(j) 'the digit written to RAM for this code
                            validCode = True
                            oppCodePosition = i 'this allows for the coder to apply text to appropriate row & input.
                            labelPosition = oppCodePosition + 1 ' the label follows the opcode
                        End If
                    Next 'end of the lines
                End If
            Next 'end of the rows

            If wordText(r, labelPosition) <> "" Then '  Checking for a label after opcode position - stores address
                For q As Integer = 0 To lineCount - 1

                    ' Labels are matched against the first word of every line, and the last match
                    ' wins. The line number becomes the address.
                    If wordText(r, labelPosition) = wordText(q, 1) Then 'checks if the word is the first is a label
                        addressText = q
                        ramAddressText = addressText

                        If q < 10 Then
                            ramAddressText = "0" + ramAddressText 'if it is less than 10 then 0
                        End If

                        validLabel = True
                    End If
                Next
            End If

            ' INP, OUT and HLT take no operand, so they count as having a valid label.
            If oppCode = 9 Then 'INP = If we have OPPCODE 9
                rowText = "INP"
                RAMtext = "901"
                validLabel = True

            ElseIf oppCode = 4 Then 'OUT = If we have OPPCODE 4
                ' OUT shares digit 9 with INP and is told apart by address 02. A cell beginning
                ' with 4 is never produced by the assembler and halts the run.
                rowText = "OUT"
                RAMtext = "902"
                validLabel = True

            ElseIf oppCode = 0 Then 'STOP = If we have OPPCODE 0
                rowText = "HLT"
                RAMtext = "0"
                validLabel = True

            ElseIf oppCode = 10 And oppCodePosition = 2 Then 'Set up the opp code for data reference
                If wordText(r, 3) = "" Then 'no info in the third word row
                    rowText = "DAT 0" 'Displayed in output.
                    RAMtext = "0"
                    validLabel = True 'so not to display the error message for no opp code(validLabel=false)

                Else 'if data row has 3 words is a real LABEL & VALUE
                    multiply = 1 'set multiply to 1
                    total = 0 'build the total number from all the digits
                    negativeDat = 0

                    'accepts negative and positive numbers never larger than 999
                    ' reads code from right to left so that units come first

                    '  the code searches for a valid character 0 - 9 and
                    '   negative numbers 0 - -9.  ASCII TABLE
                    '  Any other character results in the input being set to ZERO

                    'MULTIPLY is the Multiplier used to create the number in RAMtext

                    For n As Integer = Text.GetLength(wordText(r, 3)) To 1 Step -1

                        letterText = Mid(wordText(r, 3), n, 1)

                        ' Subtracting 48 turns "0"-"9" into 0-9; "-" (ASCII 45) becomes -3.
                        letterCode = Asc(letterText) - 48 '48 is the actual code to subtract           

                        ' A "-" anywhere makes the value negative. Example: "-25" reads 5, then 2
                        ' x 10, then the sign, giving -25.
                        If letterCode = -3 Then
                            negativeDat = -1
                        ElseIf letterCode > -1 And letterCode < 10 Then
                            letterCode = letterCode * multiply
                            total = total + letterCode
                            multiply = multiply * 10
                        Else
                            multiply = 0
                            total = 0 'User error entered // If statement
                        End If
                    Next


                    If negativeDat = -1 Then
                        total = total * -1
                    End If

                    ' Values outside -999..999 are rejected. Lines assembled before the error stay
                    ' in RAM, and the loop ends at this line.
                    If total > 999 Or total < -999 Then 'check if number is within range.
                        validLabel = True 'Suppress undiscovered label message
                        codeError = True 'input data error(WRONG)
                        errorMessage = "INPUT must" & Chr(13) & "be between" & Chr(13) & "-999 and 999"
                    Else
                        rowText = "DAT " & total
                        ' Negative values are written with their sign, e.g. "-25".
                        RAMtext = total 'as a text /string so the CPU can understand it,do not convert to integer
                        validLabel = True
                    End If

                End If

            Else
                RAMtext = oppCodeText & ramAddressText 'we need RAMtext to go directly in to the RAM
                rowText = instructionCode(oppCode) & " " & addressText 'will modify the display information with oppCode and Label

            End If ' closes the If DAT line

            If validLabel = False Then '   more info
                errorMessage = "Label" & Chr(13) & "not" & Chr(13) & "found"
                codeError = True
            End If

            If validCode = False Then
                codeError = True
                errorMessage = "OppCode" & Chr(13) & "not" & Chr(13) & "known"
            End If

            If codeError Then
                finalCode = finalCode + "<ERROR!" & Chr(13) & Chr(13) & errorMessage

            Else

                Controls.SetTextBoxText(ram(r), RAMtext)
                finalCode = finalCode & r & " " & rowText & Chr(13)

            End If

            r = r + 1

        End While

        Controls.SetTextBoxText(codeDisplay, finalCode)

        pCounter = 0
        updatePC()

        accumulator = 0
        Controls.SetTextBoxText(accumulatorBox, accumulator)

        codeNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 1, 1) * 1
        addressNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 2, 2) * 1
        resetOutput()

    End Sub

    Sub run()

        halt = False

        While Not halt

            ' Fetch: the first digit is the opcode and digits 2-3 are the address, e.g. "507"
            ' gives 5 and 07.
            codeNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 1, 1) * 1
            addressNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 2, 2) * 1
            ' The counter advances before execution, so branches simply overwrite it.
            pCounter = pCounter + 1

            If codeNumber = 0 Then  'HALT Code
                halt = True
                ' Steps back so the counter stays on the halting cell.
                pCounter = pCounter - 1

            ElseIf codeNumber = 4 Then 'unknown opcode 4 halts the processor
                halt = True
                pCounter = pCounter - 1

            ElseIf codeNumber = 1 Then '   ADD codeNumber
                accumulator = accumulator + Controls.GetTextBoxText(ram(addressNumber)) * 1
                overflowCheck()
                Controls.SetTextBoxText(accumulatorBox, accumulator)

            ElseIf codeNumber = 2 Then  '   SUBTRACT codeNumber
                accumulator = accumulator - Controls.GetTextBoxText(ram(addressNumber)) * 1
                overflowCheck()
                Controls.SetTextBoxText(accumulatorBox, accumulator)

            ElseIf codeNumber = 3 And addressNumber < 100 Then  '   STORE codeNumber
                Controls.SetTextBoxText(ram(addressNumber), accumulator)

            ElseIf codeNumber = 5 Then  '   LOAD codeNumber
                accumulator = Controls.GetTextBoxText(ram(addressNumber)) * 1
                Controls.SetTextBoxText(accumulatorBox, accumulator)

            ElseIf codeNumber = 6 Then  '   BRANCH TO  codeNumber
                pCounter = addressNumber 'here we jump directly to and into the address.

            ElseIf codeNumber = 7 And accumulator = 0 Then  '   BRANCH TO addressNumber if accumulator = 0 codeNumber
                pCounter = addressNumber 'here we jump directly to and into the address.

            ElseIf codeNumber = 8 And accumulator >= 0 Then  '   BRANCH TO addressNumber if accumulator is zero or positive codeNumber
                pCounter = addressNumber

            ElseIf codeNumber = 9 And addressNumber = 1 Then  '  Code->  INP  codeNumber with INPUT ADDRESS of 1

                If inputEntered Then
                    inputEntered = False 'input has been entered, continue with the next row
                Else
                    ' INP repeats this same cell until Enter sets inputEntered. When stepping,
                    ' each STEP re-runs INP until a value has been entered.
                    pCounter = pCounter - 1 'allows this row to repeat execution!!
                End If
                'so we run through the program until it comes to input 901 which loops around and around until
                'user presses enter

            ElseIf codeNumber = 9 And addressNumber = 2 Then  '  Code->OUT codeNumber
                accumulatorText = accumulator & Chr(13) 'since we are changing apperance of the accumulator we need another variable!
                outputText = outputText + accumulatorText
                Controls.SetTextBoxText(outputBox, outputText)
                Controls.SetTextBoxText(messageBox, instructionTxt(codeNumber))

            End If

            If pCounter > 99 Then pCounter = 0 'the counter has two digits, so box 99 is followed by box 0
            updatePC() 'so when code is run relative to the PC number the code links together 

            ' Step mode runs exactly one instruction per click.
            If stepOn Then
                halt = True
            End If

        End While 'halt

    End Sub


    Sub resetRAM()
        For k As Integer = 0 To 99 'RAM size
            Controls.SetTextBoxText(ram(k), 0)
        Next
    End Sub


    Sub calcButtons()

        yp = 0
        xp = 0

        For n As Integer = 1 To 9 'Setting the buttons 1 to 9
            ' Chr(48 + n) gives the captions "1" to "9", laid out in three columns 21 px apart and
            ' rows 25 px apart. The bottom row sits 75 px below the top.
            button(n) = Controls.AddButton(Chr(48 + n), inputX + xp * 21, inputY + yp * 25)
            Controls.SetSize(button(n), 22, 27)
            xp = xp + 1

            If xp = 3 Then 'Keypad has 3 coloumns
                xp = 0
                yp = yp + 1
            End If
        Next

        buttonNegative = Controls.AddButton("-", inputX, inputY + 75)  'Negative/Backspace

        Controls.SetSize(buttonNegative, 22, 27)

        button(0) = Controls.AddButton("0", inputX + 21, inputY + 75)
        Controls.SetSize(button(0), 22, 27)

        buttonClear = Controls.AddButton("C", inputX + 63, inputY + 50)
        Controls.SetSize(buttonClear, 24, 27)

        buttonEnter = Controls.AddButton("Enter", inputX + 42, inputY + 75)
        Controls.SetSize(buttonEnter, 46, 27)
    End Sub


    Sub checkInput()

        buttonText = Controls.GetButtonCaption(Controls.LastClickedButton)
        buttonCode = Text.GetCharacterCode(buttonText) - 48  'The ASCII code is translated to the digit value.
        inputLength = Text.GetLength(inputText)


        If buttonText = "C" Then  ' Clear button; deletes the last digit

            ' "-5" and similar single digits lose both the sign and the digit, so the sign never
            ' stands alone.
            If negative And inputLength = 2 Then

                inputText = ""
                negative = False

            Else

                inputText = Text.GetSubText(inputText, 1, inputLength - 1) 'so that it deletes one number at a time back in a line.

            End If

        ElseIf buttonText = "-" Then

            ' A sign is only added after a digit; "-0" is turned back into "0".
            If Not negative And inputLength > 0 Then

                inputText = Text.Append("-", inputText)
                negative = True

                If inputText = "-0" Then
                    inputText = "0"
                    negative = False
                End If

            Else

                ' Removes the leading sign, toggling a negative entry back to positive.
                inputText = Text.GetSubTextToEnd(inputText, 2)
                negative = False

            End If

        ElseIf buttonText = "Enter" Then

            If inputText <> "" Then

                inputEntered = True

                ' Entry is capped at three digits plus sign, so the value stays within -999..999.
                accumulator = Convert.ToInt32(inputText) 'user input goes through here.
                inputText = ""
                Controls.SetTextBoxText(accumulatorBox, accumulator)
                If stepOn Then codeNumber = 13
                negative = False 'used for negative number input.
                message()

            End If

        Else

            ' allow up to 3 digits, plus the sign for a negative number

            If negative And inputLength < 4 Or Not negative And inputLength < 3 Then

                If buttonCode = 0 And inputText = "0" Then

                    inputText = inputText 'no leading zeros after a single zero

                Else

                    ' A lone "0" is replaced by the next digit, e.g. "0" then 7 gives "7".
                    If inputText = "0" Then

                        inputText = ""

                    End If

                    inputText = Text.Append(inputText, buttonText) 'Adding text using 'buttonText'.

                End If

            End If
        End If

        Controls.SetTextBoxText(inputBox, inputText)

    End Sub


    Sub message()

        inoutText = ""
        ' For code 9 the address decides the text: 01 is INP, 02 is OUT.
        If codeNumber = 9 Then
            inoutText = "9=" + instructionTxt(9)

            If addressNumber = 2 Then
                codeNumber = 9
                inoutText = "9=" + instructionTxt(4)

            End If
            Controls.SetTextBoxText(messageBox, inoutText)

        Else

            messageText = instructionTxt(codeNumber)
            If codeNumber = 4 Then
                Controls.SetTextBoxText(messageBox, "!ERROR - unknown OPPCODE")

            ElseIf codeNumber = 0 Or codeNumber > 9 Then

                Controls.SetTextBoxText(messageBox, messageText)

            Else

                ' Builds "code=text address", e.g. "5=LOAD into accumulator the contents of RAM
                ' address 7".
                messageText = "=" + messageText
                messageText = messageText & addressNumber

                Controls.SetTextBoxText(messageBox, Text.Append(codeNumber, inoutText) + messageText)

            End If

        End If
    End Sub

    Sub updatePC()

        Controls.SetTextBoxText(pCounterBox, pCounter)
        ' Decodes the next cell so the registers and message show what will run, not what just
        ' ran.
        codeNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 1, 1) * 1
        addressNumber = Text.GetSubText(Controls.GetTextBoxText(ram(pCounter)), 2, 2) * 1

        'INP, STA etc..
        message()
        Controls.SetTextBoxText(instRegisterBox, codeNumber) 'diplay next code

        'OP-Code Address
        Controls.SetTextBoxText(addrRegisterBox, addressNumber)

        ' ypCounter is the row times 10, and 4.2 per unit gives the 42 px row spacing used by
        ' positionRam. The column times 37 matches the box spacing. Example: pCounter 23 moves the
        ' marker to (590, 130).
        ypCounter = Math.Floor(pCounter / 10) * 10 'grab the first
        xpCounter = pCounter - ypCounter
        Shapes.Move(pc_marker, 479 + xpCounter * 37, 46.0 + ypCounter * 4.2)

    End Sub


    Sub resetOutput()

        outputText = "" 'Variable OutputText.	
        Controls.SetTextBoxText(outputBox, outputText)

    End Sub

    Sub stripErrors()

        programText = Controls.GetTextBoxText(program)
        programLength = Text.GetLength(programText)  'CHECK LENGTH OF CODE IN TEXT INPUT

        '  strip out any characters not required
        '  such as any thing above z expect ~ which will be used to organise
        '  the text into a standard two dimentional array.

        tempProgramText = ""

        For p As Integer = 1 To programLength

            letterText = Text.GetSubText(programText, p, 1)  'grab a letter
            letterCode = Text.GetCharacterCode(letterText)  'change it to number code

            ' Keeps carriage returns and codes 32 to 122; line feeds, tabs and characters above
            ' "z" are dropped. Spaces become "~" and line ends "}" so compile can split words and
            ' lines.
            If letterCode = 13 Or letterCode > 31 And letterCode < 123 Then

                If letterCode = 32 Then
                    letterText = "~"
                ElseIf letterCode = 13 Then
                    letterText = "}"
                End If

                tempProgramText = tempProgramText + letterText

            End If

        Next

        ' reset programText which is the text from the user

        programText = tempProgramText + "}"
        Controls.SetTextBoxText(messageBox, "")
        letterCode = 999

        '  strip out spaces and line breaks at the start of the program

        n = 1
        ' "~" (126) and "}" (125) are both above 122, so this skips leading spaces and line
        ' breaks. Example: "~~ADD" leaves n at 4, and the text is cut to start at character 3.
        While letterCode > 122

            letterText = Text.GetSubText(programText, n, 1)
            letterCode = Text.GetCharacterCode(letterText)
            n = n + 1

        End While

        If n > 2 Then
            programText = Text.GetSubTextToEnd(programText, n - 1)
        End If

        ' The two passes are set up so no separator pair survives in the text.
        offset = 1
        testText = "~}"
        removeText()

        offset = 0
        testText = "}~"
        removeText()

        testText = "~~"
        removeText()

        testText = "}}"
        removeText()


    End Sub

    Sub removeText()  'working only with the ProgramText!!
        foundText = 99

        ' The loop only counts down on a failed search, so it repeats until the pair is gone and
        ' then ends after 99 further misses.
        While foundText > 0

            position = Text.GetIndexOf(programText, testText) - offset

            If position > 0 Then
                ' Keeps the first position characters and resumes at position + 2, so exactly one
                ' character is dropped. With offset 1 that is the "~" of "~}" (a trailing space
                ' before a line break); with offset 0 it is the second character of the pair.
                programText = Text.GetSubText(programText, 1, position) + Text.GetSubTextToEnd(programText, position + 2)
            Else
                foundText = foundText - 1
            End If

        End While

    End Sub

    Sub saveFile()

        fileSaveDlg.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        fileSaveDlg.DefaultExt = "txt"
        fileSaveDlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        fileSaveDlg.OverwritePrompt = True

        Dim fname As String
        Dim tw1, tw2 As System.IO.StreamWriter

        If (fileSaveDlg.ShowDialog() = DialogResult.OK) Then

            fname = fileSaveDlg.FileName

            programText = Controls.GetTextBoxText(program)

            If System.IO.File.Exists(fname) Then
                ' StreamWriter(path) replaces the contents of an existing file. The append form
                ' below creates a new one.
                tw1 = New System.IO.StreamWriter(fname)
                tw1.Write(programText)
                tw1.Close()


            Else
                tw2 = New System.IO.StreamWriter(fname, True)
                tw2.Write(programText)
                tw2.Close()

            End If

        End If

    End Sub

    Sub loadFile()

        fileLoadDlg.Filter = "txt files (*.txt)|*.txt"
        fileLoadDlg.DefaultExt = "txt"
        fileLoadDlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        If (fileLoadDlg.ShowDialog() = DialogResult.OK) Then

            Dim fname As String
            Dim x As System.IO.StreamReader

            fname = fileLoadDlg.FileName
            x = New System.IO.StreamReader(fname)

            file = x.ReadToEnd()
            x.Close()


            ' The loaded text is only placed in the editor; it must still be assembled.
            Controls.SetTextBoxText(program, file)

        End If

    End Sub
    Sub overflowCheck()
        ' Wraps around within -999..999 using a modulus of 1999. Example: 999 + 5 = 1004 becomes
        ' -995, and -1000 becomes 999.
        If accumulator > 999 Then
            accumulator = accumulator - 1999
        End If
        If accumulator < -999 Then
            accumulator = accumulator + 1999
        End If

    End Sub

End Module
End Namespace
