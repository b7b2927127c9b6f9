''' <summary>
''' Asks for the admin passcode: OK or Enter closes it with DialogResult.OK, Cancel or Esc with
''' DialogResult.Cancel.
''' </summary>
Public Class frmEnterPassword

    ''' <summary>
    ''' The passcode as typed.
    ''' </summary>
    Public ReadOnly Property InputValue As String
        Get
            Return txtPasscode.Text
        End Get
    End Property

End Class
