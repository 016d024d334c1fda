Option Strict Off
Option Explicit On

Imports Licensing

Namespace ZalvaVik.Dialogs

Public Class LicenseViewerDialog
    Inherits System.Windows.Forms.Form

    Dim m_FileName As String

    Friend Sub PrepareView()
        Me.Text = StringTable.Text005()
        txtContent.BackColor = System.Drawing.Color.White

        ' Whichever of PrepareView or ShowProductVersion runs last decides the file shown. It must
        ' run before the first activation.
        m_FileName = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, My.Resources.strEulaFileName)
    End Sub

    Friend Sub ShowProductVersion()
        Dim strCommonInfo As String = ""
        Dim strProduct As String = LicenseManager.gstrProductShortName, strCategory As String = "", strSubCategory As String = "", strBusiness As String = "", strLicensePersonalString As String = "", strEdition As Integer = 0, strVersionMajor As String = "", strVersionMinor As String = ""

        LicenseManager.GetProductCommonInfo(strProduct, strCategory, strSubCategory, strBusiness, strLicensePersonalString, strEdition, _
                                            strCommonInfo, strVersionMajor, strVersionMinor)

        Me.Text = strCommonInfo & StringTable.Text293() & LicenseManager.gstrProductVersion & StringTable.Text294()
        m_FileName = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, StringTable.Text295())
    End Sub

    ''' <summary>
    ''' Activated fires each time the form regains focus, so the file is read only on the first
    ''' activation. A read error is reported, the dialog is closed, and the base handler still runs.
    ''' </summary>
    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        Static bInitialized As Boolean = False

        Try
            Me.Refresh()
            Me.Select()

            'Load the file only once
            If Not bInitialized Then
                ' The flag is set before loading, so a failed load is not retried on later
                ' activations.
                bInitialized = True

                Call OpenFileToViewer(m_FileName)
            End If

        Catch ex As Exception
            Call MessageBox.Show(StringTable.Text296() & m_FileName & StringTable.Text297() & ex.Message, LicenseManager.gstrProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Setting DialogResult closes the dialog when it is shown modally.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Finally
            MyBase.OnActivated(e)
        End Try
    End Sub

    Private Sub OpenFileToViewer(ByVal i_Filename As String)
        ' A missing file gets its own warning here. Read errors propagate to the handler in
        ' OnActivated.
        If System.IO.File.Exists(i_Filename) Then
            Dim lText As String
            ' Create an instance of StreamReader to read from a file.
            Dim fs As System.IO.FileStream = System.IO.File.OpenRead(i_Filename)

            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(fs)

            ' Read and display the lines from the file until the end 
            ' of the file is reached.
            lText = sr.ReadToEnd()
            txtContent.Text = lText
            txtContent.SelectionStart = 0
            sr.Close()
            fs.Close()
        Else
            Dim strCommonInfo As String = ""
            Dim strProduct As String = LicenseManager.gstrProductShortName, strCategory As String = "", strSubCategory As String = "", strBusiness As String = "", strLicensePersonalString As String = "", strEdition As Integer = 0, strVersionMajor As String = "", strVersionMinor As String = ""

            LicenseManager.GetProductCommonInfo(strProduct, strCategory, strSubCategory, strBusiness, strLicensePersonalString, strEdition, _
                                                strCommonInfo, strVersionMajor, strVersionMinor)

            System.Windows.Forms.MessageBox.Show(StringTable.Text291() & i_Filename & StringTable.Text292(), strCommonInfo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Closes the dialog, as after a read error.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

End Class
End Namespace
