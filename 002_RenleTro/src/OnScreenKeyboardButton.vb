Imports System.ComponentModel

Public Class OnScreenKeyboardButton

    ''' <summary>
    ''' One keyboard window is shared by every button; the first button constructed creates it.
    ''' </summary>
    Private Shared OSK As OnScreenKeyboard

    Private _FocusControl As Control

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If OSK Is Nothing Then OSK = New OnScreenKeyboard
    End Sub

    Public Property FocusControl() As Control
        Get
            Return _FocusControl
        End Get
        Set(ByVal value As Control)
            _FocusControl = value
        End Set
    End Property

    Public Sub PositionKeyboard(ByVal X As Integer, ByVal Y As Integer)
        If OSK IsNot Nothing Then
            OSK.Location = New Point(X, Y)
        End If
    End Sub

    Public Sub ShowKeyboard()
        ' Closing disposes the keyboard, so a closed one is replaced, as the button's click does.
        If OSK IsNot Nothing AndAlso OSK.IsDisposed Then OSK = New OnScreenKeyboard
        If OSK IsNot Nothing Then
            OSK.Show()
        End If
    End Sub

    Public Sub HideKeyboard()
        If OSK IsNot Nothing Then
            OSK.Hide()
        End If
    End Sub

    Public Sub CloseKeyboard()
        If OSK IsNot Nothing Then
            OSK.Close()
        End If
    End Sub

    Private Sub btnOnScreenKeyboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOnScreenKeyboard.Click
        Try
            If OSK Is Nothing OrElse OSK.IsDisposed Then
                ' Note: A new instance is required here because when the keyboards is closed (X button pressed) the instance is disposed.
                OSK = New OnScreenKeyboard
            End If
            If OSK.IsActive Then
            
                OSK.Hide()
            Else
                OSK.Show()
                ' Focus is given back after Show so typing goes to the field. If FocusControl is
                ' Nothing this throws and is only logged.
                FocusControl.Focus()

            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a click never raises to the host.
            Logger.Log(Logger.LogLevel.Critical, "{0}", ex.Message)
        End Try

    End Sub
End Class
