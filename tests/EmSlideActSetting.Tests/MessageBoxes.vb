''' <summary>
''' While it lives, a timer answers each message box that opens with the next answer and records
''' its text, and hands each other dialog that opens to OnDialog.
''' </summary>
Friend Class MessageBoxes
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 50}
    Private ReadOnly answers As Queue(Of DialogResult)
    Private ReadOnly seen As New List(Of System.Windows.Forms.Form)
    Public ReadOnly Texts As New List(Of String)
    Public OnDialog As Action(Of System.Windows.Forms.Form)

    Public Sub New(ParamArray answers As DialogResult())
        Me.answers = New Queue(Of DialogResult)(answers)
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each open As System.Windows.Forms.Form In New ArrayList(Application.OpenForms)
            If Not open.Modal OrElse seen.Contains(open) Then Continue For
            seen.Add(open)
            If open.GetType().Name = "MessageBoxForm" Then
                Texts.Add(CStr(open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(open)))
                open.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.Cancel)
            ElseIf OnDialog IsNot Nothing Then
                OnDialog(open)
            End If
            Return
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
