Imports System.Windows.Forms
Imports Microsoft.Win32

Friend Class HiddenForm

    ''' <summary>
    ''' Handlers are attached to the static SystemEvents class when the form loads. While they stay
    ''' attached, this form receives power-mode and session-ending notifications for the whole
    ''' system.
    ''' </summary>
    Private Sub HiddenForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged
        AddHandler SystemEvents.SessionEnding, AddressOf SessionEnding
    End Sub

    ''' <summary>
    ''' SystemEvents is static, so it keeps a reference to this form until the handlers are removed.
    ''' Removing them on close stops notifications reaching a closed form and lets the form be
    ''' released.
    ''' </summary>
    Private Sub HiddenForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged
        RemoveHandler SystemEvents.SessionEnding, AddressOf SessionEnding
    End Sub

    Private Sub PowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)

        Select Case e.Mode
            Case PowerModes.Resume
            Case PowerModes.StatusChange
            Case PowerModes.Suspend
        End Select

    End Sub

    Private Sub SessionEnding(sender As Object, e As SessionEndingEventArgs)

        Select Case e.Reason
            Case SessionEndReasons.Logoff
            Case SessionEndReasons.SystemShutdown
        End Select

    End Sub
End Class
