' Test helper shared by the notes and tasks tests: answers every message box the code shows while it is in use.
Class DialogAnswer
    Implements IDisposable
    ReadOnly Answer As Windows.Forms.DialogResult, Timer As Threading.Timer

    Sub New(answer As Windows.Forms.DialogResult)
        Me.Answer = answer
        Timer = New Threading.Timer(AddressOf AnswerAll, Nothing, 300, 300)
    End Sub

    Sub AnswerAll(state As Object)
        Try
            For Each d As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                d.BeginInvoke(Sub() d.DialogResult = Answer)
            Next
        Catch ex As InvalidOperationException  ' the form list changed meanwhile
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Dispose()
    End Sub
End Class
