Public Class frmRebootMsg

    ''' <summary>
    ''' The ConfigChg value when True means the config files have changed this session
    ''' and a reboot is required.
    ''' </summary>
    Private _ConfigChg As Boolean
    Public Property ConfigChg() As Boolean
        Get
            Return _ConfigChg
        End Get
        Set(ByVal value As Boolean)
            _ConfigChg = value
        End Set
    End Property

    ''' <summary>
    ''' The SvrUpdate value when True means the Loader server app has 
    ''' been updated this session and a reboot is required.
    ''' </summary>
    Private _SvrUpdate As Boolean
    Public Property SvrUpdate() As Boolean
        Get
            Return _SvrUpdate
        End Get
        Set(ByVal value As Boolean)
            _SvrUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' The GuiUpdate value when True means the Loader Gui desktop apps on the clients have
    ''' been updated this session and a reboot is required to update.
    ''' </summary>
    Private _GuiUpdate As Boolean
    Public Property GuiUpdate() As Boolean
        Get
            Return _GuiUpdate
        End Get
        Set(ByVal value As Boolean)
            _GuiUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' Load runs once, when the form is first shown, so ConfigChg, SvrUpdate and GuiUpdate must be
    ''' set before showing it; later changes are not displayed.
    ''' </summary>
    Private Sub frmRebootMsg_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' This form holds no timer; the 15 seconds is only message text.
        Dim msg As String = "This unit will reboot in approximately 15 seconds to commit changes." & vbNewLine & vbNewLine
        ' Concatenating a Boolean with & writes "True" or "False".
        msg &= "Config Change = " & ConfigChg & vbNewLine
        msg &= "Server Update = " & SvrUpdate & vbNewLine
        msg &= "Gui Client Update = " & GuiUpdate

        txtMsg.Text = msg

    End Sub
End Class
