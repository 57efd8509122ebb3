Imports DP5Engine

Public NotInheritable Class About

#Region " Event Handlers "

    Private Sub About_Load(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles MyBase.Load
        ' With the title-bar close button disabled, cmdClose is the dialog's visible way to close.
        NativeMethods.DisableCloseWindowButton(Me)

        'CHANGED: 25/03/07 
        'Get string from GlobalItems function
        lblCoName.Text = GlobalItems.Company
        lblPhoneNo.Text = "Tel: " & GlobalItems.PhoneNo
        lblFaxNo.Text = "Fax: " & GlobalItems.FaxNo
        lblURL.Text = GlobalItems.Website

        lblVersionData.Text = String.Format( _
            System.Globalization.CultureInfo.InvariantCulture, _
            "{0} {1}", _
            My.Application.Info.ProductName, _
            My.Application.Info.Version.ToString())

        'Get Serial No and User information from registry entries.
        Dim notRegistered As Boolean = False
        ' Only the two registry exceptions mean the Registration Wizard was not completed; any
        ' other exception still propagates out of Load.
        Try
            lblUser.Text = AppConfig.UserName
            lblSerial.Text = AppConfig.SerialNumber
        Catch ex As AppConfigRegKeyException
            ' Registry Exception not throw as it will be because there is
            ' no registry entries as the user has not completed the Registration Wizard.
            notRegistered = True
        Catch ex As AppConfigRegValueException
            ' Registry Exception not throw as it will be because there is
            ' no registry entries as the user has not completed the Registration Wizard.
            notRegistered = True
        End Try
        ' Both labels are overwritten even when the user name was read and only the serial number
        ' failed.
        If notRegistered = True Then
            lblUser.Text = "NOT REGISTERED"
            lblSerial.Text = "NOT REGISTERED"
        End If

        ' lblLangVer is hidden by the designer.
        lblLangVer.Text = "English Language"

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub 'cmdClose_Click

    Private Sub lblEmailAddr_Click(ByVal sender As System.Object, _
                                   ByVal e As System.EventArgs) Handles lblEmailAddr.Click
        'CHANGED: 26/03/07
        'Use GlobalItems to get Email
        NativeMethods.OpenBrowser(GlobalItems.Email)
    End Sub

    Private Sub lblURL_Click(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) Handles lblURL.Click
        ' Opens SupportURL, which need not match the Website text shown in lblURL.
        NativeMethods.OpenBrowser(GlobalItems.SupportURL)
    End Sub

#End Region 

End Class
