Imports RenleTro.RFID.ThingMagic

''' <summary>
''' Edits the options that frmMain reads after it closes. OK (enabled only when Authorized) saves
''' them; Cancel leaves them as they were.
''' </summary>
Public Class frmOptions

    Public Sub New(Authorized As Boolean, MXe As MXeControl)
        InitializeComponent()

        With AppConfigControl.ApplicationOptions
            txtReaderAddress.Text = .ReaderAddress
            numReadPower.Value = Math.Min(numReadPower.Maximum, Math.Max(numReadPower.Minimum, CDec(.ReadPower)))
            txtCoreUrl.Text = .CoreUrl
            numMaxLogSize.Value = .MaxLogSize
            chkDebugLogging.Checked = .EnableDebugLogging
        End With

        lblSerialNumber.Text = "Reader serial number: " & MXe.SerialNumber
        btnOK.Enabled = Authorized
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        With AppConfigControl.ApplicationOptions
            .ReaderAddress = txtReaderAddress.Text
            .ReadPower = numReadPower.Value
            .CoreUrl = txtCoreUrl.Text
            .MaxLogSize = CInt(numMaxLogSize.Value)
            .EnableDebugLogging = chkDebugLogging.Checked
        End With

        AppConfigControl.Save()
    End Sub

End Class
