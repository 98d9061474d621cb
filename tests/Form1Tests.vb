''' <summary>
''' Starts the application through its entry point and checks that the first open form is shown,
''' visible and titled Form1.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub StartShowsMainWindow()
        Dim title As String = Nothing
        Dim visible As Boolean
        ' Runs once the message loop goes idle, and closing the form is what lets the Invoke call
        ' return so the asserts run.
        Dim onIdle As EventHandler = Sub()
                                         Dim form As Form = Application.OpenForms(0)
                                         title = form.Text
                                         visible = form.Visible
                                         form.Close()
                                     End Sub
        AddHandler Application.Idle, onIdle
        GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        RemoveHandler Application.Idle, onIdle

        Assert.True(visible)
        Assert.Equal("Form1", title)
    End Sub

End Class
