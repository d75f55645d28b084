' Stands in for the Small Basic library's GraphicsWindow: one Windows Forms window, run on a UI
' thread of its own that keeps the program going after Main returns, until the window is closed.
Namespace Microsoft.SmallBasic.Library

    Public NotInheritable Class GraphicsWindow

        Private Shared form As Form
        Private Shared ReadOnly images As New List(Of KeyValuePair(Of Point, Image))
        Friend Shared font As New Font("Tahoma", 12, GraphicsUnit.Pixel)
        Friend Shared brush As Color = Color.Black

        ' The window, made with its UI thread on first use.
        Friend Shared ReadOnly Property Window As Form
            Get
                SyncLock images
                    If form Is Nothing Then
                        Dim ready As New ManualResetEvent(False)
                        Dim ui As New Thread(
                            Sub()
                                form = New Form With {.StartPosition = FormStartPosition.Manual}
                                AddHandler form.Paint, AddressOf PaintImages
                                AddHandler form.FormClosed, Sub() Application.ExitThread()
                                Dim handle As IntPtr = form.Handle ' made here, so calls from other threads are marshalled
                                ready.Set()
                                Application.Run()
                            End Sub)
                        ui.SetApartmentState(ApartmentState.STA)
                        ui.Start()
                        ready.WaitOne()
                    End If
                    Return form
                End SyncLock
            End Get
        End Property

        ' Runs work on the window's thread and gives back what it returns.
        Friend Shared Function OnWindow(Of T)(work As Func(Of T)) As T
            If Window.InvokeRequired Then Return CType(Window.Invoke(work), T)
            Return work()
        End Function

        Friend Shared Sub OnWindow(work As Action)
            OnWindow(Function()
                         work()
                         Return True
                     End Function)
        End Sub

        ' An image file that cannot be read gives Nothing, and so draws nothing. A path written
        ' with backslashes is read with this system's separator.
        Friend Shared Function LoadImage(file As String) As Image
            Try
                Return Image.FromFile(file.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Sub PaintImages(sender As Object, e As PaintEventArgs)
            For Each drawn In images
                e.Graphics.DrawImage(drawn.Value, drawn.Key)
            Next
        End Sub

        Public Shared WriteOnly Property Width As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.ClientSize = New Size(value, Window.ClientSize.Height))
            End Set
        End Property

        Public Shared WriteOnly Property Height As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.ClientSize = New Size(Window.ClientSize.Width, value))
            End Set
        End Property

        Public Shared WriteOnly Property Left As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.Left = value)
            End Set
        End Property

        Public Shared WriteOnly Property Top As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.Top = value)
            End Set
        End Property

        Public Shared WriteOnly Property Title As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.Text = value)
            End Set
        End Property

        ' A colour name such as "lightblue".
        Public Shared WriteOnly Property BackgroundColor As Primitive
            Set(value As Primitive)
                OnWindow(Sub() Window.BackColor = Color.FromName(value))
            End Set
        End Property

        ' 0 keeps the window at a fixed size; the client size stays as it was.
        Public Shared WriteOnly Property CanResize As Primitive
            Set(value As Primitive)
                OnWindow(Sub()
                             Dim client As Size = Window.ClientSize
                             Window.FormBorderStyle = If(value = 0, FormBorderStyle.FixedSingle, FormBorderStyle.Sizable)
                             Window.MaximizeBox = value <> 0
                             Window.ClientSize = client
                         End Sub)
            End Set
        End Property

        ' FontName, FontSize and BrushColor apply to the controls added after them.
        Public Shared WriteOnly Property FontName As Primitive
            Set(value As Primitive)
                font = New Font(CStr(value), font.Size, GraphicsUnit.Pixel)
            End Set
        End Property

        Public Shared WriteOnly Property FontSize As Primitive
            Set(value As Primitive)
                font = New Font(font.FontFamily, CSng(value.Number), GraphicsUnit.Pixel)
            End Set
        End Property

        Public Shared WriteOnly Property BrushColor As Primitive
            Set(value As Primitive)
                brush = Color.FromName(value)
            End Set
        End Property

        ' Paints the image on the window's background.
        Public Shared Sub DrawImage(imageName As Primitive, x As Primitive, y As Primitive)
            Dim picture As Image = LoadImage(imageName)
            If picture Is Nothing Then Return
            OnWindow(Sub()
                         images.Add(New KeyValuePair(Of Point, Image)(New Point(x, y), picture))
                         Window.Invalidate()
                     End Sub)
        End Sub

        Public Shared Sub Show()
            OnWindow(Sub() Window.Show())
        End Sub

    End Class

End Namespace
