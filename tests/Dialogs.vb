Imports System.Windows.Forms

''' <summary>
''' A WinForms timer that closes the message boxes and records their text, and answers the
''' address-book dialog: picks the entry at PickEntry (0-based) with OK, or cancels when it is -1.
''' It ticks while a modal window runs on the thread that made it.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly m_timer As New Timer With {.Interval = 50}
    Public ReadOnly Texts As New List(Of String)
    Public PickEntry As Integer = -1

    Public Sub New()
        AddHandler m_timer.Tick, AddressOf Answer
        m_timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each window As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If window.Name = "AddressBook" Then
                Dim list As ListBox = window.Controls.OfType(Of ListBox).First()
                If PickEntry >= 0 Then list.SelectedIndex = PickEntry
                window.DialogResult = If(PickEntry >= 0, DialogResult.OK, DialogResult.Cancel)
            Else
                Texts.Add(CStr(window.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(window)))
                window.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class
