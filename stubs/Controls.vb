' Stands in for the Small Basic library's Controls: buttons and text boxes on the GraphicsWindow,
' known by the names they are given when added.
Namespace Microsoft.SmallBasic.Library

    Public NotInheritable Class Controls

        Private Shared ReadOnly named As New Dictionary(Of String, Control)
        <ThreadStatic> Private Shared clicked As String

        ' Raised for each click on a thread of its own, so that a handler that is still running
        ' (RUN waiting for the keypad) never holds up the window or the next click.
        Public Shared Event ButtonClicked()

        ' The button whose click is being handled on this thread.
        Public Shared ReadOnly Property LastClickedButton As Primitive
            Get
                Return clicked
            End Get
        End Property

        ' Adds a control to the window under a new name such as "Button3" or "TextBox7".
        Friend Shared Function Add(kind As String, make As Func(Of Control), x As Primitive, y As Primitive) As Primitive
            Return GraphicsWindow.OnWindow(
                Function()
                    Dim item As Control = make()
                    item.Name = kind & (named.Count + 1)
                    item.Location = New Point(x, y)
                    item.Font = GraphicsWindow.font
                    item.ForeColor = GraphicsWindow.brush
                    named.Add(item.Name, item)
                    GraphicsWindow.Window.Controls.Add(item)
                    Return CType(item.Name, Primitive)
                End Function)
        End Function

        Friend Shared Sub Change(name As Primitive, work As Action(Of Control))
            GraphicsWindow.OnWindow(Sub() work(named(name)))
        End Sub

        ' A text box shows CR, LF and CR LF as line breaks and gives its lines back joined by CR LF.
        Private Shared Function LineBreaks(text As String) As String
            Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        End Function

        Public Shared Function AddButton(caption As Primitive, left As Primitive, top As Primitive) As Primitive
            Return Add("Button",
                       Function()
                           Dim button As New Button With {.Text = caption, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                           AddHandler button.Click, Sub() Click(button.Name)
                           Return button
                       End Function, left, top)
        End Function

        Private Shared Sub Click(name As String)
            Dim handler As New Thread(
                Sub()
                    clicked = name
                    RaiseEvent ButtonClicked()
                End Sub)
            handler.IsBackground = True
            handler.SetApartmentState(ApartmentState.STA)
            handler.Start()
        End Sub

        Public Shared Function AddTextBox(left As Primitive, top As Primitive) As Primitive
            Return Add("TextBox", Function() New TextBox(), left, top)
        End Function

        Public Shared Function AddMultiLineTextBox(left As Primitive, top As Primitive) As Primitive
            Return Add("TextBox", Function() New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical}, left, top)
        End Function

        Public Shared Sub SetSize(control As Primitive, width As Primitive, height As Primitive)
            Change(control, Sub(item)
                                item.AutoSize = False
                                item.Size = New Size(width, height)
                            End Sub)
        End Sub

        Public Shared Sub HideControl(controlName As Primitive)
            Change(controlName, Sub(item) item.Visible = False)
        End Sub

        Public Shared Sub ShowControl(controlName As Primitive)
            Change(controlName, Sub(item) item.Visible = True)
        End Sub

        Public Shared Function GetButtonCaption(buttonName As Primitive) As Primitive
            Return GraphicsWindow.OnWindow(Function() CType(named(buttonName).Text, Primitive))
        End Function

        Public Shared Sub SetTextBoxText(textBoxName As Primitive, text As Primitive)
            Change(textBoxName, Sub(item) item.Text = LineBreaks(text))
        End Sub

        Public Shared Function GetTextBoxText(textBoxName As Primitive) As Primitive
            Return GraphicsWindow.OnWindow(Function() CType(LineBreaks(named(textBoxName).Text), Primitive))
        End Function

    End Class

End Namespace
