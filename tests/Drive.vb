''' <summary>
''' Drives the plug-in as a user would: the stand-in host runs the CONVUTMGEO command, while a
''' timer plays each step in turn on the forms that are open. A step returns True once it has done
''' its part. A click that opens a modal dialog is posted (Click), so that the tick returns.
''' </summary>
Friend Module Drive
    Private LastMessage As Form

    Public Sub ClearSavedChoices()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Valnero", False)
    End Sub

    Public Sub RunCommand(ParamArray steps As Func(Of Boolean)())
        Dim done = 0
        Dim failure As Exception = Nothing
        Dim limit = DateTime.Now.AddSeconds(60)
        ' The forms write seconds with the machine's decimal mark; the expected figures use ".".
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim fail = Sub(ex As Exception)
                       If failure Is Nothing Then failure = ex
                       ' S A I R on every open form ends the command; other dialogs are closed.
                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                           Dim sair = f.Controls.Find("CMDSAIR", True).OfType(Of Button)().FirstOrDefault()
                           If sair IsNot Nothing Then sair.PerformClick() Else f.Close()
                       Next
                   End Sub
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(s, e) fail(e.Exception)
        AddHandler Application.ThreadException, onError
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       Try
                                           If failure IsNot Nothing Then fail(failure) : Return
                                           If done < steps.Length AndAlso steps(done)() Then done += 1
                                           If DateTime.Now > limit Then Throw New TimeoutException("step " & done & " did not come")
                                       Catch ex As Exception
                                           fail(ex)
                                       End Try
                                   End Sub
            timer.Start()
            Bricscad.Runtime.Host.Main({GetType(FormCONVUTMGEO).Assembly.Location, "CONVUTMGEO"})
        End Using
        RemoveHandler Application.ThreadException, onError
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.Equal(steps.Length, done)
    End Sub

    ''' <summary>The visible form of type T, other than the one given.</summary>
    Public Function Shown(Of T As Form)(Optional other As Form = Nothing) As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso f IsNot other)
    End Function

    ''' <summary>Mono keeps what a posted call throws for EndInvoke, so it is handed on here.</summary>
    Public Sub Click(button As Button)
        button.BeginInvoke(New Action(Sub()
                                          Try
                                              button.PerformClick()
                                          Catch ex As Exception
                                              Application.OnThreadException(ex)
                                          End Try
                                      End Sub))
    End Sub

    ''' <summary>Sets a ComboBox whose change opens a modal dialog.</summary>
    Public Sub Choose(box As ComboBox, index As Integer)
        box.BeginInvoke(New Action(Sub() box.SelectedIndex = index))
    End Sub

    ''' <summary>A step that clicks CALCULAR on the shown form of type T.</summary>
    Public Function Calcular(Of T As Form)() As Boolean
        Dim form As Object = Shown(Of T)()
        If form IsNot Nothing Then Click(form.CMDCALCULA)
        Return form IsNot Nothing
    End Function

    ''' <summary>A step that clicks S A I R on the shown form of type T.</summary>
    Public Function Sair(Of T As Form)() As Boolean
        Dim form As Object = Shown(Of T)()
        If form IsNot Nothing Then Click(form.CMDSAIR)
        Return form IsNot Nothing
    End Function

    ''' <summary>
    ''' A step that sets the shown FormCONVUTMGEO to "Geografica -> UTM", which hides it and opens
    ''' FormCONVGEOUTM.
    ''' </summary>
    Public Function ToGeographicForm() As Boolean
        Dim form = Shown(Of FormCONVUTMGEO)()
        If form IsNot Nothing Then Choose(form.ComboBox1, 0)
        Return form IsNot Nothing
    End Function

    ''' <summary>A step that closes the next message box.</summary>
    Public Function CloseMessage() As Boolean
        Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f IsNot LastMessage AndAlso f.GetType().Name = "MessageBoxForm")
        If box IsNot Nothing Then box.Close()
        LastMessage = If(box, LastMessage)
        Return box IsNot Nothing
    End Function

    ''' <summary>
    ''' A step that types the file name into the open file dialog and opens it, or cancels the
    ''' dialog when the name is Nothing.
    ''' </summary>
    Public Function PickFile(path As String) As Boolean
        Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "DialogForm")
        If dialog Is Nothing Then Return False
        If path Is Nothing Then Click(dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Cancel")) : Return True
        dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
        Click(dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open"))
        Return True
    End Function
End Module
