''' <summary>
''' The confirmation dialog of Terminate, Terminate Tree and Priority. Its yes button carries
''' ButtonText with ButtonSubText under it; the close button says no.
''' </summary>
Public Class AskBox
    Enum AskBoxState
        Yes
        No
    End Enum

    Enum FocusedButtonState
        Button
        CloseButton
    End Enum

    ''' <summary>
    ''' The button that has the focus when the box opens.
    ''' </summary>
    Public FocusedButton As FocusedButtonState

    Public WriteOnly Property Title As String
        Set(ByVal value As String)
            Me.Text = value
        End Set
    End Property

    Public WriteOnly Property TitleText As String
        Set(ByVal value As String)
            lblTitleText.Text = value
        End Set
    End Property

    Public WriteOnly Property DescriptionText As String
        Set(ByVal value As String)
            lblDescriptionText.Text = value
        End Set
    End Property

    Public WriteOnly Property ButtonText As String
        Set(ByVal value As String)
            btnYes.Text = value
        End Set
    End Property

    Public WriteOnly Property ButtonSubText As String
        Set(ByVal value As String)
            lblButtonSubText.Text = value
        End Set
    End Property

    Public WriteOnly Property CloseButtonText As String
        Set(ByVal value As String)
            btnClose.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the box modally with its top left corner at X, Y; -1, -1 centres it on the screen.
    ''' Only the yes button gives Yes: the close button, Esc and the frame's close give No.
    ''' </summary>
    Public Overloads Function Show(ByVal X As Integer, ByVal Y As Integer) As AskBoxState
        If X = -1 AndAlso Y = -1 Then
            Me.StartPosition = FormStartPosition.CenterScreen
        Else
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(X, Y)
        End If
        If FocusedButton = FocusedButtonState.CloseButton Then Me.ActiveControl = btnClose Else Me.ActiveControl = btnYes
        If Me.ShowDialog() = DialogResult.Yes Then Return AskBoxState.Yes
        Return AskBoxState.No
    End Function
End Class
