' Activates the product from a dialog, either with a typed password or from a folder that holds a
' product configuration file. On load it fills its labels from license data read through
' LicenseManager, shows the product ID and loads an info text file into a read-only box. The OK
' handler picks the activation path from str_KeyForm and from whether a folder was entered. It
' then calls LicenseManager.ActivateProduct_common and reports through DialogResult and
' LicenseManager.bPasswordOk, which Cancel resets to False.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Namespace Licensing
Friend Class ActivationForm2
	Inherits System.Windows.Forms.Form
	
	
	''' <summary>
	''' Selects the OK path; in the code shown only Form_Load sets it, to StringTable.Text258, which
	''' picks the password branch.
	''' </summary>
	Dim str_KeyForm As String
	
	Private Sub cmdBrowseFilePath_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowseFilePath.Click
		Dim ReturnedPath As String
		' An empty result leaves the current path text untouched.
		ReturnedPath = LicenseManager.ActivateDlg(Me.Handle.ToInt32)
		
		If ReturnedPath <> "" Then
			txtFilePath.Text = ReturnedPath
		End If
		
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		LicenseManager.bPasswordOk = False
		Me.Close()
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		
		' Errors are skipped rather than raised, so later steps test Err or a status value
		' themselves.
		On Error Resume Next
		
		Dim i_Status As Integer
		Dim strPassword As String
		Dim strMsg As String
		
		If str_KeyForm = StringTable.Text258 Then
			'----- Default form. Get the password and activate the product
			strPassword = Trim(txtFirst.Text)
			' Whitespace-only input trims to empty and is refused without calling activation,
			' leaving DialogResult Abort.
			If strPassword = "" Then
				MsgBox(StringTable.Text310, MsgBoxStyle.Information, LicenseManager.gstrProductLongName)
				Me.DialogResult = System.Windows.Forms.DialogResult.Abort
			Else
				
				LicenseManager.ActivateProduct_common((LicenseManager.gstrProductShortName), LicenseManager.gstrProductVersion, StringTable.Text258, strPassword, i_Status)
				' Any nonzero status counts as success.
				If i_Status Then
					Me.DialogResult = System.Windows.Forms.DialogResult.OK
				Else
					Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
				End If
				
				' Set to True after any activation attempt, whether it succeeded or not; the
				' outcome itself is carried by DialogResult.
				LicenseManager.bPasswordOk = True
				
				Me.Close()
			End If
		ElseIf txtFilePath.Text <> "" Then 
			LicenseManager.gstrProductDestConfigFileName = StringTable.Ϋ & LicenseManager.gstrProductShortName & StringTable.Ψ
			
			' Clearing first means any message prepended below comes only from the existence
			' check.
			Err.Clear()
			' The folder text is joined directly to the file name with nothing between, so
			' together they must already form the full path.
			If Not System.IO.File.Exists(txtFilePath.Text & LicenseManager.gstrProductDestConfigFileName) Then
				
				strMsg = StringTable.Text311
				
				If Err.Description <> "" Then
					strMsg = Err.Description & StringTable.Text002 & strMsg
				End If
				
				MsgBox(strMsg, MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
			Else
				' Here the folder path takes the password's place, and the status is not turned
				' into a DialogResult.
				LicenseManager.ActivateProduct_common((LicenseManager.gstrProductShortName), LicenseManager.gstrProductVersion, StringTable.ό, txtFilePath.Text, i_Status)
				
				Me.Close()
			End If
		Else
			' Reached when the folder box is empty.
			MsgBox(StringTable.Text312, MsgBoxStyle.Exclamation, LicenseManager.gstrProductLongName)
		End If
	End Sub
	
	Private Sub cmdPurchase_Click()
		LicenseManager.ShellExecute((Me.Handle.ToInt32), StringTable.Text308, StringTable.Text309, LicenseManager.strPurchaseUrl, "", 3)
	End Sub
	
	Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim strLicenseNumber As String
		Dim strLicenseHost As String = ""
		Dim strLicenseType As String
		Dim strPassword As String = ""
		Dim strValueCheckSum As String
		
		Dim strExpirationDate As String = ""
		Dim strVersionLimit As String = ""
		Dim strUser As String = ""
		Dim strFunctionality As String = ""
		Dim strSignature As String = ""
		Dim strSeatCount As String = ""
		Dim intSeatCount As Short = 0
		Dim strFirstFile As String = ""
		Dim strSecondFile As String = ""
		Dim strFirstFileDate As String = ""
		Dim strSecondFileDate As String = ""
		Dim strFirstFileVersion As String = ""
		Dim strSecondFileVersion As String = ""
		Dim strReserved1 As String = ""
		Dim strReserved2 As String = ""
		Dim strReserved3 As String = ""
		Dim strReserved4 As String = ""
		Dim strReserved5 As String = ""
		
		Me.Text = StringTable.Text302 & LicenseManager.gstrProductLongName
		
		cmdOk.Text = StringTable.Text303
		
		str_KeyForm = StringTable.Text258
		
		LicenseManager.bPasswordOk = False
		
		' The info box is filled before any license data is read.
		LoadActivateInfoFile(LicenseManager.gstrActivateInfoFileName)
		
		LicenseManager.SetAppPath_common((LicenseManager.gszAppPath))
		
		strLicenseNumber = ""
		
		strLicenseType = ""
		
		strValueCheckSum = ""
		
		' Of the values passed, only strLicenseType and strLicenseNumber are read afterwards.
		LicenseManager.GetORPutLicenseInfo(StringTable.Π, StringTable.Ο, LicenseManager.gstrConfigFileName, (LicenseManager.gstrProductShortName), LicenseManager.gstrProductVersion, strLicenseHost, strUser, strExpirationDate, strVersionLimit, strFunctionality, strSignature, strLicenseNumber, strLicenseType, strSeatCount, intSeatCount, strFirstFile, strSecondFile, strFirstFileDate, strSecondFileDate, strFirstFileVersion, strSecondFileVersion, strPassword, strReserved1, strReserved2, strReserved3, strReserved4, strReserved5, strValueCheckSum)
		
		lblLicenseType.Text = StringTable.о
		
		lblLicenseType.Text = lblLicenseType.Text & strLicenseType
		
		If strLicenseType = "" Then
			lblRegisterDesc.Text = StringTable.Text304
		Else
			lblRegisterDesc.Text = StringTable.Text305
		End If
		
		' A license number equal to StringTable.Υ shows fixed text instead of the ID read from the
		' configuration.
		If strLicenseNumber = StringTable.Υ Then
			lblPID.Text = StringTable.Text306
		Else
			lblPID.Text = LicenseManager.GetIDFromCFG_common((LicenseManager.gstrProductShortName), LicenseManager.gstrProductVersion)
		End If
		
		' The ID is displayed in txtPID, moved to the hidden label's left edge.
		lblPID.Visible = False
		
		txtPID.Text = lblPID.Text
		
		txtPID.Left = lblPID.Left
		
		' This overwrites the description chosen above, so StringTable.Text307 is the text that
		' shows.
		lblRegisterDesc.Text = StringTable.Text307
		
	End Sub
	
	Private Sub lblSampleLicenseKey_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lblSampleLicenseKey.MouseMove
		Dim Button As Short = eventArgs.Button \ &H100000
		Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
		Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
		Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
		lblSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Hand
		lblSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Default
	End Sub
	
	Private Sub lblSampleLicenseKey_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSampleLicenseKey.Click
		' Shows OptionsForm modally with StringTable.Text003 as its option, then sets the option
		' to Text301 after the form closes.
		Dim frmHelpForm As New OptionsForm
		frmHelpForm.gstrShowOption = StringTable.Text003
		frmHelpForm.ShowDialog()
		frmHelpForm.Close()
		frmHelpForm.gstrShowOption = StringTable.Text301
		frmHelpForm = Nothing
	End Sub
	
	''' <summary>
	''' Fills txtActivateInfo with the file's lines, each followed by StringTable.Text002. A missing
	''' or unopenable file leaves the box empty and editable; otherwise the box ends read-only with
	''' the form's background colour.
	''' </summary>
	Sub LoadActivateInfoFile(ByVal strFileName As String)
		
		On Error Resume Next
		
		txtActivateInfo.ReadOnly = False
		txtActivateInfo.Text = ""
		
		If Not System.IO.File.Exists(strFileName) Then
			Exit Sub
		End If
		
		' File number 1 is fixed, so if that number is already in use the open fails and the
		' method ends.
		FileOpen(1, strFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
		If Err.Number > 0 Then
			Exit Sub
		End If
		
		Dim strDataIn As String
		
		While Not EOF(1)
			strDataIn = LineInput(1)
			' A read error stops the loop, but the file is still closed below.
			If Err.Number > 0 Then
				Exit While
			End If
			
			txtActivateInfo.Text = txtActivateInfo.Text & strDataIn & StringTable.Text002
			If Err.Number > 0 Then
				Exit While
			End If
		End While
		
		FileClose(1)
		
		txtActivateInfo.ReadOnly = True
		txtActivateInfo.BackColor = Me.BackColor
		
		
	End Sub
	
End Class
End Namespace
