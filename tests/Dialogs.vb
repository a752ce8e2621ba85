Imports System.Reflection

''' <summary>
''' Answers the modal message boxes and dialogs that the window opens, as a user would: each one is
''' matched in turn against what the test expects (a part of its text), then its button is clicked.
''' One that isn't expected is closed and recorded, and Dispose fails the test.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Private ReadOnly m_expected As New Queue(Of Func(Of Form, String, Boolean))
    Private WithEvents m_timer As New Timer With {.Interval = 50}
    Private ReadOnly m_done As New HashSet(Of Form)
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Unexpected As New List(Of String)

    Public Sub New()
        m_timer.Start()
    End Sub

    ''' <summary>A message box whose text holds the given part, answered with the given button.</summary>
    Public Sub Expect(textPart As String, Optional button As String = "OK")
        m_expected.Enqueue(Function(f, text)
                               If Not text.Contains(textPart) Then Return False
                               ClickButton(f, button)
                               Return True
                           End Function)
    End Sub

    ''' <summary>A dialog of the given type, handled by the action (which must close it).</summary>
    Public Sub ExpectForm(Of T As Form)(handle As Action(Of T))
        m_expected.Enqueue(Function(f, text)
                               If Not TypeOf f Is T Then Return False
                               handle(CType(f, T))
                               Return True
                           End Function)
    End Sub

    Public ReadOnly Property Pending As Integer
        Get
            Return m_expected.Count
        End Get
    End Property

    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse m_done.Contains(f) Then Continue For
            m_done.Add(f)
            Dim text As String = MessageText(f)
            Seen.Add(text)
            If m_expected.Count > 0 AndAlso m_expected.Peek()(f, text) Then
                m_expected.Dequeue()
            Else
                Unexpected.Add(text)
                f.DialogResult = DialogResult.Cancel
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>A message box's title and text (Mono's message box keeps its text in a field), else the form's title.</summary>
    Private Shared Function MessageText(f As Form) As String
        Dim fld As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return f.Text & ": " & If(fld Is Nothing, "", CStr(fld.GetValue(f)))
    End Function

    Friend Shared Sub ClickButton(f As Form, caption As String)
        Dim all As New List(Of Control)
        Dim pending As New Stack(Of Control)(f.Controls.Cast(Of Control)())
        Do While pending.Count > 0
            Dim c As Control = pending.Pop()
            all.Add(c)
            For Each child As Control In c.Controls
                pending.Push(child)
            Next
        Loop
        CType(all.First(Function(c) TypeOf c Is Button AndAlso c.Text.Replace("&", "") = caption), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Stop()
        m_timer.Dispose()
        Assert.True(Unexpected.Count = 0, "Unexpected dialogs: " & String.Join(" | ", Unexpected) & "; seen: " & String.Join(" | ", Seen))
        Assert.True(m_expected.Count = 0, m_expected.Count & " expected dialog(s) did not appear; seen: " & String.Join(" | ", Seen))
    End Sub

End Class
