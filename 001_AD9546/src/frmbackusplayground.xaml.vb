Public Partial Class BackusPlayground

    Public Sub New()
        InitializeComponent()

        ' Initialize the interpreter (likely to have been done already, but this is safeguard)
        pyInitInterpreter()
    End Sub

    ' Handle entries and such
    Protected Overridable Sub divVal_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles entry.KeyDown
        If e.Key = System.Windows.Input.Key.Return Then

            ' One buffer receives the error text and, only when that is empty, the result value.
            Dim errstring As New System.Text.StringBuilder(512)

            Try
                ' Execute equivalent of python "out = str(in)"
                pyExecStr("_result = str(" + Me.entry.Text + ")", errstring)
                If errstring.Length > 0 Then
                    Me.Display.Text = "Error: " + errstring.ToString()
                Else
                    pyGetValue("_result", errstring)
                    Me.Display.Text = errstring.ToString()
                End If
            Catch ex As FormatException
                Me.Display.Text = "Error: " + ex.Message
            Catch ex As NullReferenceException
                Me.Display.Text = "Error: " + ex.Message
            End Try
        End If
    End Sub

End Class
