' Runs a product's trial licensing. It reads a license file from the application folder, checks
' the recorded usage timestamps against the evaluation period, appends a new timestamp, and shows
' an activation dialog that lets the user keep evaluating or switch to a full version. Evaluation
' is the main path: it may first check machine state through Fennodex_LicAutoConfig, then
' ReadEvalPeriod fills evalPeriod, isUnlimited, productTitle and usageDates, and CheckEvalDates
' validates those dates with IsDateValid and records the current run with WriteUsageDate.
' ReadLicenseInfo and UpdateLicenseInfo copy license details from the config file into private
' text fields, which read-only properties expose. Much of the state lives in shared globals such
' as gnTotal, gnStart, gbExceed, gbOkFlag and gbActivateFullVersion rather than in instance
' fields, and SetAppPath must run first so licenseFilePath points at the license file.
Imports System.IO
Imports Licensing

Namespace ZalvaVik
Public Class Fennodex_LicEvaluation
    ''' <summary>
    ''' Evaluation length as returned by ReadEvalPeriod; IsDateValid rejects any stored date whose
    ''' first difference value reaches it.
    ''' </summary>
    Dim evalPeriod As Short
    ''' <summary>
    ''' Difference between the first stored usage date and now, filled by GetDateDiffValues in
    ''' CheckEvalDates and turned into gnStart there.
    ''' </summary>
    Dim elapsedDays As Short
    ''' <summary>
    ''' True after a token carrying the eval-period tag and false again after the end tag;
    ''' ReadEvalPeriod copies the final value to gbDateFlag.
    ''' </summary>
    Dim dateFlag As Boolean
    ''' <summary>
    ''' Filled from index 1 upward by ReDim Preserve, so index 1 holds the first date entry read and
    ''' CheckEvalDates measures elapsed time from it.
    ''' </summary>
    Dim usageDates() As String
    ''' <summary>
    ''' Number of filled entries in usageDates; both readers stop adding at 25000, CheckEvalDates
    ''' fails at that count, and only UpdateLicenseInfo resets it to 0.
    ''' </summary>
    Dim dateCount As Short
    ''' <summary>
    ''' Set when the license file carries the full-version tag or an unlimited period; Evaluation
    ''' then skips the date checks and the dialog.
    ''' </summary>
    Dim isUnlimited As Boolean
    ''' <summary>
    ''' The first non-empty title is kept, because SetProductTitle and ReadEvalPeriod both assign it
    ''' only while it is empty.
    ''' </summary>
    Dim productTitle As String
    Dim customerNameText As String
    Dim reservedCode As Short
    Dim reservedFlag As Boolean
    Dim copyrightText As String
    Public strMsg As String
    Dim licenseFilePath As String
    Dim licenseTypeText As String
    Dim licenseDisplayNameText As String
    Dim licenseDescriptionText As String
    Dim numLicenseText As String
    Dim licenseEditionText As String
    ''' <summary>
    ''' Created fresh in RegisterProduct for each registration.
    ''' </summary>
    Private registerForm As ActivationForm2
    ''' <summary>
    ''' Created in New and released at the end of Evaluation, so every member that touches the form
    ''' needs it to still exist.
    ''' </summary>
    Private evalForm As ActivationForm
    Public Event ActivationComplete()
    Private licenseInfoLine As String
    Private productKeyText As String
    Private productOemText As String
    Private reservedText1 As String
    Private reservedText2 As String
    Private reservedCount As Short
    Private transactionIdText As String
    Private customerEmailText As String
    Private purchasedDateText As String
    Private validUntilDateText As String
    Private reservedText3 As String
    Private validFromDateText As String
    Private validUntilNameText As String
    Private validFromNameText As String
    Private unitNameText As String
    Private totalUnitsText As String
    ''' <summary>
    ''' The ANSI API fills the passed buffer and returns the number of characters it wrote;
    ''' GetSystemFolder cuts the buffer to that length.
    ''' </summary>
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    ''' <summary>
    ''' Enabled and visible are switched together, so a disabled button is also hidden; Evaluation
    ''' runs its machine-configuration block only while this button is enabled.
    ''' </summary>
    Public Sub ActivateFullVersion(ByVal bEnable As Boolean)
        'Enable or disable Activate button depending on bEnable value
        evalForm.cmdActivateFullVersion.Enabled = bEnable
        evalForm.cmdActivateFullVersion.Visible = bEnable
        evalForm.lblActivationID.Visible = bEnable
    End Sub
    ''' <summary>
    ''' Appends a timestamp entry for the current run to the license file; a False result makes
    ''' CheckEvalDates fail.
    ''' </summary>
    Private Function WriteUsageDate() As Boolean
        On Error GoTo L0
        Dim h As String
        ' Builds two-digit month, day, hour, minute and second parts by keeping the last two
        ' characters of the pad string joined to the number, while the year is written as DatePart
        ' returns it; the result is wrapped in the date start and end tags.
        h = StringTable.DateTag() & Right(StringTable.ZeroPad() & DatePart(DateInterval.Month, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 2) & StringTable.DateSeparator() & Right(StringTable.ZeroPad() & DatePart(DateInterval.Day, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 2) & StringTable.DateSeparator() & CStr(DatePart(DateInterval.Year, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) & StringTable.Blank() & Right(StringTable.ZeroPad() & DatePart(DateInterval.Hour, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 2) & StringTable.TimeSeparator() & Right(StringTable.ZeroPad() & DatePart(DateInterval.Minute, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 2) & StringTable.TimeSeparator() & Right(StringTable.ZeroPad() & DatePart(DateInterval.Second, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 2) & StringTable.DateTagEnd()
        Dim strOption As String = StringTable.PutOption()
        Dim strSection As String = StringTable.DateSection()
        Dim strFile As String = licenseFilePath
        Dim strProductName As String = ""
        Dim strProductVersion As String = ""
        Dim strTmpProductKey As String = ""
        Dim strTmpProductName As String = ""
        Dim strTmpOEM As String = ""
        Dim strTmpMajorVer As String = ""
        Dim strTmpMinorVer As String = ""
        Dim strTmpLicType As String = ""
        Dim strTmpDisplayName As String = ""
        Dim strTmpDescription As String = ""
        Dim iTmpPeriod As Short = 0
        Dim strTmpTransactionID As String = ""
        Dim strTmpCustomer As String = ""
        Dim strTmpEmail As String = ""
        Dim strTmpNumLicense As String = ""
        Dim strTmpPurchaseDate As String = ""
        Dim strTmpExpiredDate As String = ""
        Dim strTmpActivationId As String = ""
        Dim strTmpStartDate As String = ""
        Dim strTmpValidUntilName As String = ""
        Dim strTmpValidFromName As String = ""
        Dim strTmpUnitName As String = ""
        Dim strTmpTotalUnits As String = ""
        Dim strTmpEdition As String = ""

        ' Passes the timestamp with the put option and the date section name; every local after it
        ' only fills the call's remaining parameter slots and is not read afterward.
        GetORPutLicenseInfo(strOption, strSection, strFile, strProductName, strProductVersion, h, strTmpProductKey, strTmpProductName, strTmpOEM, strTmpMajorVer, strTmpMinorVer, strTmpLicType, strTmpDisplayName, strTmpDescription, iTmpPeriod, strTmpTransactionID, strTmpCustomer, strTmpEmail, strTmpNumLicense, strTmpPurchaseDate, strTmpExpiredDate, strTmpActivationId, strTmpStartDate, strTmpValidUntilName, strTmpValidFromName, strTmpUnitName, strTmpTotalUnits, strTmpEdition)
        ' Returning here keeps the normal path out of the error handler below.
        Return True
' On any error the user sees the message and the function returns its default False.
L0:
        Dim iErr As Integer = Err.Number
        MsgBox(Err.Description, MsgBoxStyle.Information, gstrProductLongName & StringTable.UsageErrorTitle())
    End Function
    ''' <summary>
    ''' Returns True only when the entry count is under 25000 and every stored date passes
    ''' IsDateValid. It then measures elapsed time from the first entry, writes a new usage entry,
    ''' and sets gnStart to the 1-based day number.
    ''' </summary>
    Private Function CheckEvalDates() As Boolean
        If dateCount < 25000 Then
            If dateCount <> 0 Then
                Dim l As Short
                If dateCount >= 1 Then
                    For l = 1 To dateCount
                        If Not IsDateValid(usageDates(l)) Then
                            Return False
                        End If
                    Next
                End If
                ' The first entry is the earliest one read from the file, so the elapsed value
                ' counts from the start of the trial.
                GetDateDiffValues(usageDates(1), StringTable.DateDiffMode(), elapsedDays, 0, 0, 0, 0)
            End If
            If WriteUsageDate() = False Then Return False
            ' For example, a difference of 3 gives day 4; with no stored dates elapsedDays keeps
            ' its last value, which is 0 on a new instance, giving day 1.
            gnStart = elapsedDays + 1
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Collects date entries line by line, decoding each line with Deentinf and keeping 22
    ''' characters starting at position 9 of each matching line. If the file does not exist it exits
    ''' with the default False.
    ''' </summary>
    Private Function ReadUsageDates() As Boolean
        On Error GoTo L0
        Dim h As String
        Dim g As String
        If File.Exists(licenseFilePath) = True Then
            ' File number 1 is also used by ReadEvalPeriod, so the two reads cannot overlap.
            FileOpen(1, licenseFilePath, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            Do While EOF(1) = False
                h = LineInput(1)
                g = Deentinf(1, h)
                ' InStr returns the match position, which is nonzero when found, so the combined
                ' test is true only for non-empty decoded lines containing the entry tag.
                If Not (g = "") And InStr(g, StringTable.DateEntryTag()) Then
                    g = Mid(g, 9, 22)
                    dateCount += 1
                    ReDim Preserve usageDates(dateCount)
                    usageDates(dateCount) = g
                End If
                h = "" : g = ""
            Loop
            FileClose(1)
            Return True
        End If
        Exit Function
L0:
        Dim iErr As Integer = Err.Number
        MsgBox(Err.Description, MsgBoxStyle.Information, gstrProductLongName & StringTable.ReadErrorTitle())
    End Function
    ''' <summary>
    ''' GetDateDiffValues fills five values from the date. The first must be below evalPeriod and
    ''' the second and third must each be below 2. For example, with evalPeriod 30, a first value of
    ''' 31 fails, 5 with 0 and 0 passes, and a negative first value matches neither branch, so the
    ''' default False is returned.
    ''' </summary>
    Private Function IsDateValid(ByVal h As String) As Boolean
        Dim g As Short
        Dim i As Integer
        Dim j As Integer
        Dim k As Short
        Dim l As Short

        GetDateDiffValues(h, StringTable.DateDiffMode(), g, k, l, i, j)
        If g < evalPeriod And k < 2 And l < 2 Then
            ' A positive first value is accepted when the second and third are both zero, the
            ' second is ±1 and the third zero, or both are ±1; for example, second -3 passes the
            ' outer test but fails here.
            If (g > 0 And k = 0 And l = 0) Or (g > 0 And Math.Abs(k) = 1 And l = 0) Or (g > 0 And Math.Abs(k) = 1 And Math.Abs(l) = 1) Then
                IsDateValid = True
            ElseIf (g = 0 And k = 0 And l = 0) AndAlso (((i > 0) Or (i = 0 And j >= 0))) Then
                IsDateValid = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads the Windows system directory into a 145-character buffer and trims it to the returned
    ''' length. If the call fails and returns 0, the result is the path separator alone.
    ''' </summary>
    Private Function GetSystemFolder() As String
        Dim h As String
        Dim g As Integer
        h = New String(Chr(0), 145)
        g = GetSystemDirectory(h, 145)
        h = Left(h, g)
        If Right(h, 1) <> StringTable.PathSeparator() Then
            GetSystemFolder = h & StringTable.PathSeparator()
        Else
            GetSystemFolder = h
        End If
    End Function
    ''' <summary>
    ''' Returns how the host may run: AppCancel, or a value from GetEvalFlag_common for the
    ''' evaluation or full flag. iCallerId 0 shows the dialog modally, and any other value decides
    ''' from the OK button's enabled state without showing it.
    ''' </summary>
    Public Function Evaluation(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Short) As CReturn

        If evalForm.cmdActivateFullVersion.Enabled Then
            Dim objAutoConfig As New Fennodex_LicAutoConfig()
            objAutoConfig.SetAppPath(gszAppPath)
            ' Option 3 loads the license fields, including licenseTypeText, which is copied to the
            ' global right after the state check.
            Me.ReadLicenseInfo(CShort(3), StringTable.ReadOption(), gstrConfigFileName, szProductName, szVersion, "", "", "", "", CShort(0), "")
            Dim iTmpResult As Short = objAutoConfig.CheckState(szProductName, szVersion)
            ' States 3 to 6 are fatal: the form is closed, a matching message is shown, and
            ' AppCancel is returned.
            If iTmpResult = 3 Or iTmpResult = 4 Or iTmpResult = 5 Or iTmpResult = 6 Then
                Evaluation = CReturn.AppCancel
                objAutoConfig = Nothing
                evalForm.Close()
                evalForm = Nothing
                Select Case iTmpResult
                    Case 3
                        MsgBox(StringTable.StateErrorMessage3(), MsgBoxStyle.Critical, gstrProductLongName)
                    Case 4
                        MsgBox(StringTable.StateErrorMessage4(), MsgBoxStyle.Critical, gstrProductLongName)
                    Case 5
                        MsgBox(StringTable.StateErrorMessage5(), MsgBoxStyle.Critical, gstrProductLongName)
                    Case 6
                        MsgBox(StringTable.StateErrorMessage6(), MsgBoxStyle.Critical, gstrProductLongName)
                End Select
                Exit Function
            End If

            gstrProductLicenseType = licenseTypeText

            ' State 2 returns the full-version flag at once, without reading dates or showing the
            ' dialog.
            If iTmpResult = 2 Then
                Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.AppFull)
                objAutoConfig = Nothing
                evalForm.Close()
                evalForm = Nothing

                Exit Function
            End If

            ' State 0 configures the machine before the activation ID is read back from the
            ' config.
            If iTmpResult = 0 Then
                objAutoConfig.SetAppPath(gszAppPath)
                objAutoConfig.ConfigureMechine(szProductName, szVersion)
            End If

            gszActivationID = objAutoConfig.GetIDFromCFG(szProductName, szVersion)

            ' For Exchange the ID is wrapped in copies of its own first and last characters, for
            ' example "AB12" becomes "AAB122".
            If iProductCode = ProductInfo.Exchange Then
                Dim first As String = Left(gszActivationID, 1)
                Dim last As String = Right(gszActivationID, 1)
                Dim newAID As String = first & gszActivationID & last
                gszActivationID = newAID
            End If

            objAutoConfig = Nothing
        End If
        ' This runs after ReadLicenseInfo, so gnTotal ends up holding the evaluation period rather
        ' than the unit count stored there.
        evalPeriod = ReadEvalPeriod()
        gnTotal = evalPeriod
        If isUnlimited = False Then
            Dim Obj1 As Object
            ' Valid dates lead to the normal dialog loop; otherwise the expired loop below runs
            ' with gbExceed set.
            If CheckEvalDates() = True Then
                Do While gbActivateFullVersion = False
                    If productTitle <> "" Then
                    End If
                    If copyrightText <> "" Then
                        SetCopyrightString(copyrightText)
                    End If
                    evalForm.lblActivationID.Text = evalForm.lblActivationID.Text & gszActivationID
                    evalForm.txtActivationID.Text = gszActivationID
                    gbOkFlag = False
                    evalForm.Text = gstrProductLongName
                    If iCallerId = 0 Then
                        evalForm.ShowDialog()
                    Else  'Is it called in the thread mode?
                        If evalForm.cmdOK.Enabled = True Then
                            gbOkFlag = True
                        Else
                            gbOkFlag = False
                        End If
                    End If
                    ' OK without activation returns the evaluation flag, and activation without OK
                    ' tries the full-version switch. Any other combination cancels.
                    If gbOkFlag = True And gbActivateFullVersion = False Then
                        Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.Appeval)
                        Exit Do
                    ElseIf gbOkFlag = False And gbActivateFullVersion = True Then
                        Obj1 = New Fennodex_LicAutoConfig()
                        ' Obj1 is typed Object, so this call is late-bound; a False result counts
                        ' as success and returns AppFull. A True result cancels, clears the
                        ' activation flag and repeats the loop.
                        If Not Obj1.ChangeFullVersionStatus(szProductName, szVersion, gszAppPath) Then
                            Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.AppFull)
                            Exit Do
                        Else
                            Evaluation = CReturn.AppCancel
                            gbActivateFullVersion = False
                        End If
                    Else
                        Evaluation = CReturn.AppCancel
                        Exit Do
                    End If
                Loop
            Else
                gbExceed = True
                Do While gbActivateFullVersion = False
                    If productTitle <> "" Then
                    End If
                    If copyrightText <> "" Then
                        SetCopyrightString(copyrightText)
                    End If

                    evalForm.lblActivationID.Text = evalForm.lblActivationID.Text & gszActivationID
                    evalForm.txtActivationID.Text = gszActivationID

                    ' In the expired path a new form is created on every pass and shown
                    ' modelessly, and then modally when iCallerId is 0; only activation leads to a
                    ' non-cancel result.
                    evalForm = New ActivationForm
                    evalForm.Show()
                    If iCallerId = 0 Then evalForm.ShowDialog()
                    If gbOkFlag = False And gbActivateFullVersion = True Then
                        Obj1 = New Fennodex_LicAutoConfig()
                        If Not Obj1.ChangeFullVersionStatus(szProductName, szVersion, gszAppPath) Then
                            Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.AppFull)
                            Exit Do
                        Else
                            Evaluation = CReturn.AppCancel
                            gbActivateFullVersion = False
                        End If
                    Else
                        Evaluation = CReturn.AppCancel
                        Exit Do
                    End If
                Loop
            End If
        Else
            Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.Appeval)
        End If
        ' evalForm is Nothing after Evaluation returns, on this path and on the early exits above.
        evalForm.Close()
        evalForm = Nothing
        ' License info is reloaded so licenseTypeText reflects any activation made in the dialog.
        Me.ReadLicenseInfo(CShort(3), StringTable.ReadOption(), gstrConfigFileName, szProductName, szVersion, "", "", "", "", CShort(0), "")
        ' Every non-cancel result, including AppFull from the loops, is recomputed here with the
        ' refreshed license type and the evaluation flag.
        If Evaluation = CReturn.AppCancel Then
            Exit Function
        Else
            Evaluation = GetEvalFlag_common(licenseTypeText, LicenseManager.CReturn.Appeval)
            Exit Function
        End If
    End Function
    Private Sub SetOkFlag(ByVal h As Boolean)
        gbOkFlag = h
    End Sub

    ''' <summary>
    ''' With bSpace a blank goes before each character, so "AB" becomes blank, A, blank, B before
    ''' trimming. If both the product long name and version globals are set, they replace the passed
    ''' title on the labels.
    ''' </summary>
    Public Sub SetProductTitle(ByVal strProductTitle As String, Optional ByRef bSpace As Boolean = False)
        Dim l As Short
        evalForm.lblTitle1.Text = ""
        If bSpace = True Then
            For l = 1 To Len(strProductTitle)
                evalForm.lblTitle1.Text &= StringTable.Blank() & Mid(strProductTitle, l, 1)
            Next
        Else
            evalForm.lblTitle1.Text = strProductTitle
        End If
        If gstrProductLongName <> "" And gstrProductVersion <> "" Then
            evalForm.lblTitle1.Text = gstrProductLongName & StringTable.TitleVersionSeparator() & gstrProductVersion
        End If
        If productTitle = "" Then
            productTitle = strProductTitle
        End If
        ' The trimmed first title is copied to the second and third labels, so all three show the
        ' same text.
        evalForm.lblTitle1.Text = Trim(evalForm.lblTitle1.Text)
        evalForm.lblTitle2.Text = Trim(evalForm.lblTitle1.Text)
        evalForm.lblTitle3.Text = Trim(evalForm.lblTitle1.Text)
    End Sub
    Private Sub SetUnlimited()
        isUnlimited = True
    End Sub
    ''' <summary>
    ''' Reads the whole license file into one string, with line breaks dropped, and decodes it once.
    ''' It then splits the result on LICENSEINFO_SEPARATOR and tests each token against the tags in
    ''' order, acting only on the first tag that matches. It returns 0 when there is no period tag,
    ''' the period is unlimited or empty, or an error such as a failed CShort sends control to the
    ''' handler.
    ''' </summary>
    Private Function ReadEvalPeriod() As Short
        On Error GoTo L0
        Dim l As Short
        Dim h As String
        Dim k As String
        Dim Sam2 As String = ""
        h = ""
        dateFlag = False
        gbDateFlag = False
        If File.Exists(licenseFilePath) = True Then
            Dim Sam As String = ""
            Dim m As Integer
            k = ""
            m = 0
            Dim obj As Object
            FileClose(m)
            FileOpen(1, licenseFilePath, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            Do While EOF(1) = False
                Sam = LineInput(1)
                Sam2 = Sam2 & Sam
                Sam = ""
            Loop
            FileClose(1)
            k = Deentinf(1, Sam2)
            obj = Split(k, LICENSEINFO_SEPARATOR, -1, CompareMethod.Binary)
            ' Each Mid here starts just past the tag and drops the token's last character; for a
            ' 20-character period token, Mid(h, 21, -1) would fail, while for a 30-character one
            ' it keeps characters 21 through 29.
            For l = LBound(obj) To UBound(obj)
                h = obj(l)
                If InStr(h, StringTable.FullVersionTag()) Then
                    h = Mid(h, 13, Len(h) - 13)
                    SetUnlimited()
                ElseIf InStr(h, StringTable.EvalPeriodTag()) Then
                    h = Mid(h, 21, Len(h) - 21)
                    If LCase(h) = StringTable.UnlimitedValue() Then
                        isUnlimited = True
                    Else
                        If Not h = "" Then
                            ReadEvalPeriod = CShort(h)
                        End If
                    End If
                    dateFlag = True
                ElseIf InStr(h, StringTable.EvalEndTag()) Then
                    dateFlag = False
                ElseIf InStr(h, StringTable.ProductTitleTag()) Then
                    h = Mid(h, 16, Len(h) - 16)
                    If Not (h = "") And productTitle = "" Then
                        productTitle = Trim(h)
                    End If
                ElseIf InStr(h, StringTable.DateTag()) And dateCount < 25000 Then
                    dateCount += 1
                    ReDim Preserve usageDates(dateCount)
                    usageDates(dateCount) = Mid(h, 9, Len(h) - 9)
                End If
                h = ""
            Next
            gbDateFlag = dateFlag
        End If
        Exit Function
L0:
        Dim iErr As Integer = Err.Number
    End Function
    Public Sub SetCopyrightString(ByVal strCopyright As String)
        If strCopyright <> "" Then
            evalForm.lblCopyright.Text = strCopyright
        End If
        If copyrightText = "" Then
            copyrightText = strCopyright
        End If
        If strCopyright = "" Then
            gstrCopyright = StringTable.DefaultCopyright()
        Else
            gstrCopyright = strCopyright
        End If
    End Sub
    Public Function GetTotalPeriod() As Short
        ' The evaluation period, as last stored in gnTotal by Evaluation, IsEvalPeriodExpired or
        ' an option-3 license read.
        Return gnTotal
    End Function
    Public Function GetNthDay() As Short
        ' The 1-based day number set by the last successful CheckEvalDates.
        Return gnStart
    End Function
    Public Function GetNumLicense() As String
        Return numLicenseText
    End Function
    ''' <summary>
    ''' An empty path is ignored and leaves the previous paths in place. A separator is added only
    ''' when the path lacks a trailing one.
    ''' </summary>
    Public Sub SetAppPath(ByVal szAppPath As String)
        If szAppPath <> "" Then
            If Right(szAppPath, 1) <> StringTable.PathSeparator() Then
                licenseFilePath = szAppPath & StringTable.PathSeparator() & strLicenseFile
                gstrLicenseFileName = szAppPath & StringTable.LicenseFileWithSeparator()
            Else
                licenseFilePath = szAppPath & strLicenseFile
                gstrLicenseFileName = szAppPath & StringTable.LicenseFileName()
            End If
            gszAppPath = szAppPath
        End If
    End Sub
    ''' <summary>
    ''' Resets the shared activation flag and the default URL and file names, and sets the product
    ''' code to DocKIT; later property assignments can replace them.
    ''' </summary>
    Private Sub InitDefaults()
        gbActivateFullVersion = False
        strPurchaseUrl = StringTable.DefaultPurchaseUrl()
        strConfigFileName = StringTable.DefaultConfigFile()
        strActInfoFileName = StringTable.DefaultActInfoFile()
        strLicenseFile = StringTable.DefaultLicenseFile()
        iProductCode = ProductInfo.DocKIT
    End Sub
    Public Sub New()
        MyBase.New()
        evalForm = New ActivationForm
        InitDefaults()
    End Sub
    Public Property EvalMsg() As Object
        Get
        End Get
        Set(ByVal Value As Object)
            evalForm.strContents = CStr(Value)
        End Set
    End Property
    Public Property PurchaseUrl() As Object
        Get
            Return strPurchaseUrl
        End Get
        Set(ByVal Value As Object)
            strPurchaseUrl = CStr(Value)
        End Set
    End Property
    Public Property ConfigFile() As Object
        Get
            Return strConfigFileName
        End Get
        Set(ByVal Value As Object)
            ' An empty value is ignored and the current name is kept; the same rule applies to
            ' ActinfoFile.
            If Value <> "" Then
                strConfigFileName = CStr(Value)
            End If
        End Set
    End Property
    Public Property ActinfoFile() As Object
        Get
            Return strActInfoFileName
        End Get
        Set(ByVal Value As Object)
            If Value <> "" Then
                strActInfoFileName = CStr(Value)
            End If
        End Set
    End Property
    Public Property ProductCode() As ProductInfo
        Get
            Return iProductCode
        End Get
        Set(ByVal Value As ProductInfo)
            iProductCode = Value
        End Set
    End Property
    Public Property LicenseFile() As Object
        Get
            Return strLicenseFile
        End Get
        Set(ByVal Value As Object)
            ' The new value is stored only while strLicenseFile already holds a non-empty name.
            If strLicenseFile <> "" Then
                strLicenseFile = CStr(Value)
            End If
        End Set
    End Property
    Public WriteOnly Property ProductLongName() As Object
        Set(ByVal Value As Object)
            gstrProductLongName = CStr(Value)
        End Set
    End Property
    Public WriteOnly Property ProductShortName() As Object
        Set(ByVal Value As Object)
            gstrProductShortName = CStr(Value)
        End Set
    End Property
    Public WriteOnly Property ProductVersion() As Object
        Set(ByVal Value As Object)
            gstrProductVersion = CStr(Value)
        End Set
    End Property

    Public ReadOnly Property CustomerName() As String
        Get
            Return customerNameText
        End Get
    End Property
    Public ReadOnly Property LicenseType() As String
        Get
            Return licenseTypeText
        End Get
    End Property
    Public ReadOnly Property LicenseDisplayName() As String
        Get
            Return licenseDisplayNameText
        End Get
    End Property
    Public ReadOnly Property LicenseDescription() As String
        Get
            Return licenseDescriptionText
        End Get
    End Property
    ''' <summary>
    ''' Reading this property runs CheckEvalDates, which also appends a usage entry to the license
    ''' file. An exempt license type forces False, and a reached valid-until date then forces True,
    ''' so the expiry date takes precedence.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodExpired() As Boolean
        Get
            evalPeriod = ReadEvalPeriod()
            gnTotal = evalPeriod
            If gbExceed = False Then
                If CheckEvalDates() = True Then
                    If gbExceed = False Then
                        IsEvalPeriodExpired = False
                    Else
                        IsEvalPeriodExpired = True
                    End If
                Else
                    IsEvalPeriodExpired = True
                End If
            Else
                IsEvalPeriodExpired = True
            End If

            If licenseTypeText = StringTable.ExemptLicenseType1() Or licenseTypeText = StringTable.ExemptLicenseType2() Then
                IsEvalPeriodExpired = False
            End If

            If Not (validUntilDateText = "") Then
                If IsValidUntilReached(validUntilDateText) Then
                    IsEvalPeriodExpired = True
                End If
            End If

        End Get
    End Property

    Public ReadOnly Property TransactionID() As String 'Transaction ID
        Get
            Return transactionIdText
        End Get
    End Property
    Public ReadOnly Property CustomerEmail() As String
        Get
            Return customerEmailText
        End Get
    End Property
    Public ReadOnly Property PurchasedDate() As String 'Purchase date
        Get
            Return purchasedDateText
        End Get
    End Property
    ''' <summary>
    ''' The result stays at its default False unless a valid-from date is present and
    ''' IsValidFromStarted reports it has begun.
    ''' </summary>
    Public ReadOnly Property IsEvalPeriodStarted() As Boolean
        Get
            If licenseTypeText = StringTable.ExemptLicenseType1() Or licenseTypeText = StringTable.ExemptLicenseType2() Then
                IsEvalPeriodStarted = False
            End If
            If Not (validFromDateText = "") Then
                If IsValidFromStarted(validFromDateText) Then
                    IsEvalPeriodStarted = True
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property ValidUntilDisplayName() As String
        Get
            ' The default caption is stored in the field on first read, so later reads return it
            ' unchanged.
            If validUntilNameText = "" Then
                validUntilNameText = StringTable.ValidUntilCaption()
            End If
            Return validUntilNameText
        End Get
    End Property
    Public ReadOnly Property ValidUntilDate() As String 'Expiration date
        Get
            Return validUntilDateText
        End Get
    End Property
    Public ReadOnly Property ValidFromDisplayName() As String
        Get
            If validFromNameText = "" Then
                validFromNameText = StringTable.ValidFromCaption()
            End If
            Return validFromNameText
        End Get
    End Property
    Public ReadOnly Property ValidFromDate() As String 'start date
        Get
            Return validFromDateText
        End Get
    End Property
    ''' <summary>
    ''' Returns the days left on the license plus one, or 0 when now is on or after the valid-until
    ''' date. For example, a difference of 9 returns 10. CDate raises an error for an empty or
    ''' unparseable date, and nothing here handles it.
    ''' </summary>
    Public Function GetRemainingLicensedDays() As Short
        Dim iTmp As Integer = 0
        iTmp = Date.Compare(Now, CDate(validUntilDateText))
        Dim iTmpModuleTimePeiod As Short
        If iTmp < 0 Then
            GetDateDiffValues(validUntilDateText, StringTable.RemainingDaysMode(), iTmpModuleTimePeiod, 0, 0, 0, 0)
            iTmpModuleTimePeiod = iTmpModuleTimePeiod + 1
        Else
            iTmpModuleTimePeiod = 0
        End If
        Return iTmpModuleTimePeiod
    End Function
    Public ReadOnly Property UnitDisplayName() As String
        Get
            Return unitNameText
        End Get
    End Property
    Public ReadOnly Property TotalNumberOfUnits() As String
        Get
            Return totalUnitsText
        End Get
    End Property
    Public WriteOnly Property CurrentNumberOfUnits() As Object
        Set(ByVal Value As Object)
            gstrCurrentNumberOfUnits = CStr(Value)
        End Set
    End Property
    Public ReadOnly Property LicenseEdition() As String
        Get
            Return licenseEditionText
        End Get
    End Property
    ''' <summary>
    ''' Shows the registration form modally, takes its result from gcrRegdReturnValue, and then
    ''' reloads the license fields using the product short name and version globals.
    ''' </summary>
    Public Function RegisterProduct() As CReturn
        registerForm = New ActivationForm2
        registerForm.ShowDialog()
        registerForm.Close()
        RegisterProduct = gcrRegdReturnValue

        Me.ReadLicenseInfo(CShort(3), StringTable.ReadOption(), gstrConfigFileName, gstrProductShortName, gstrProductVersion, "", "", "", "", CShort(0), "")
    End Function
    ''' <summary>
    ''' Options 1 and 2 return selected values through the ByRef parameters, and any other option
    ''' stores the full result in the instance fields and gnTotal. The locals are positional slots
    ''' whose names differ from what they feed; for example, strTmpFirstName fills
    ''' licenseDisplayNameText and strMinorVer is returned as the OEM value. The Short result is
    ''' never assigned, so it is always 0.
    ''' </summary>
    Private Function ReadLicenseInfo(ByVal iOption As Short, ByVal szReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef strProductName As String = "", Optional ByRef strProductVerion As String = "", Optional ByRef strProductOEM As String = "", Optional ByRef strLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef strRegd As String = "") As Short
        On Error GoTo L0
        Dim iTmpUnits As Short
        Dim strInsertLineReturn As String = ""
        Dim strTmpProductKey As String = ""
        Dim strTmpProductName As String = ""
        Dim strTmpOEM As String = ""
        Dim strMajorver As String = ""
        Dim strMinorVer As String = ""
        Dim iLicType As String = ""
        Dim strTmpFirstName As String = ""
        Dim strTmpLastName As String = ""
        Dim strTransactionID As String = ""
        Dim strTmpCustomer As String = ""
        Dim strEmail As String = ""
        Dim strTmpNumLicense As String = ""
        Dim strPurchaseDate As String = ""
        Dim strExpiredDate As String = ""
        Dim strTmpActivationId As String = ""
        Dim strStartDate As String = ""
        Dim strTmpLicNumber As String = ""
        Dim strTmpLicType As String = ""
        Dim strTmpNumLic As String = ""
        Dim strTmpPurchasedDate As String = ""
        Dim strTmpValidUntilDate As String = ""

        GetORPutLicenseInfo(szReadFromOption, StringTable.LicenseSection(), szConfigFileName, szSrcProductName, szSrcProductVersion, strInsertLineReturn, strTmpProductKey, strTmpProductName, strTmpOEM, strMajorver, strMinorVer, iLicType, strTmpFirstName, strTmpLastName, iTmpUnits, strTransactionID, strTmpCustomer, strEmail, strTmpNumLicense, strPurchaseDate, strExpiredDate, strTmpActivationId, strStartDate, strTmpLicNumber, strTmpLicType, strTmpNumLic, strTmpPurchasedDate, strTmpValidUntilDate)
        If iOption = 1 Or iOption = 2 Then
            strProductName = strTmpProductName
            strProductVerion = strMajorver
            strProductOEM = strMinorVer
            strLicenseType = iLicType
            strRegd = strTmpActivationId
            iEvalPeriod = iTmpUnits
        Else
            licenseInfoLine = strInsertLineReturn
            productKeyText = strTmpProductKey
            productOemText = strTmpOEM
            licenseTypeText = iLicType
            licenseDisplayNameText = strTmpFirstName
            licenseDescriptionText = strTmpLastName
            gnTotal = iTmpUnits
            transactionIdText = strTransactionID
            customerNameText = strTmpCustomer
            customerEmailText = strEmail
            numLicenseText = strTmpNumLicense
            purchasedDateText = strPurchaseDate
            validUntilDateText = strExpiredDate
            strRegd = strTmpActivationId
            validFromDateText = strStartDate
            validUntilNameText = strTmpLicNumber
            validFromNameText = strTmpLicType
            unitNameText = strTmpNumLic
            totalUnitsText = strTmpPurchasedDate
            licenseEditionText = strTmpValidUntilDate
        End If
' Normal completion also reaches this label, with Err.Number at 0.
L0:
        If (Err.Number > 0) Then
            Exit Function
        End If
    End Function
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String)
        Dim frmAbout As Dialogs.AboutDialog = New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, "", "", False, Nothing, Nothing)
        frmAbout.ShowDialog(objOwnerForm)
        frmAbout = Nothing
    End Sub
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String, ByVal userDataPath As String, ByVal appDataFolderName As String, ByVal showAppDataFolderChangeTooltip As Boolean, ByVal handler As Fennodex_LicEvaluation.AppDataFolderChangeCallback, ByVal licenseActivationHandler As Fennodex_LicEvaluation.LicenseActivatedCallback)
        Dim frmAbout As Dialogs.AboutDialog = New Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, userDataPath, appDataFolderName, showAppDataFolderChangeTooltip, handler, licenseActivationHandler)
        frmAbout.ShowDialog(objOwnerForm)
        frmAbout = Nothing
    End Sub
    ''' <summary>
    ''' Works like ReadLicenseInfo but is public and maps its slots to matching names. The
    ''' field-storing branch also clears gbExceed, dateCount and elapsedDays, so the next expiry
    ''' check re-reads dates into usageDates from index 1.
    ''' </summary>
    Public Sub UpdateLicenseInfo(ByVal iOption As Short, ByVal strReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef szActivationID As String = "")
        On Error GoTo L0
        Dim piTmpUnits As Short
        Dim pInsertLineReturn As String = ""
        Dim pProductKey As String = ""
        Dim pProductName As String = ""
        Dim pOEM As String = ""
        Dim ppMajorver As String = ""
        Dim ppMinorVer As String = ""
        Dim pLicType As String = ""
        Dim pFirstName As String = ""
        Dim pLastName As String = ""
        Dim pTransactionID As String = ""
        Dim pCustomer As String = ""
        Dim pEmail As String = ""
        Dim pTmpNumLicense As String = ""
        Dim pPurchaseDate As String = ""
        Dim pExpiredDate As String = ""
        Dim cpActivationId As String = ""
        Dim pStartDate As String = ""
        Dim pValidUntilName As String = ""
        Dim pValidFromName As String = ""
        Dim pUnitName As String = ""
        Dim pTotalUnits As String = ""
        Dim pEdition As String = ""
        GetORPutLicenseInfo(strReadFromOption, StringTable.LicenseSection(), szConfigFileName, szSrcProductName, szSrcProductVersion, pInsertLineReturn, pProductKey, pProductName, pOEM, ppMajorver, ppMinorVer, pLicType, pFirstName, pLastName, piTmpUnits, pTransactionID, pCustomer, pEmail, pTmpNumLicense, pPurchaseDate, pExpiredDate, cpActivationId, pStartDate, pValidUntilName, pValidFromName, pUnitName, pTotalUnits, pEdition)
        If (iOption = 1 Or iOption = 2) Then
            szProductName = pProductName
            szMajorVersion = ppMajorver
            szMinorVersion = ppMinorVer
            szLicenseType = pLicType
            szActivationID = cpActivationId
            iEvalPeriod = piTmpUnits
        Else
            licenseInfoLine = pInsertLineReturn
            productKeyText = pProductKey
            productOemText = pOEM
            licenseTypeText = pLicType
            licenseDisplayNameText = pFirstName
            licenseDescriptionText = pLastName
            gnTotal = piTmpUnits
            transactionIdText = pTransactionID
            customerNameText = pCustomer
            customerEmailText = pEmail
            numLicenseText = pTmpNumLicense
            purchasedDateText = pPurchaseDate
            validUntilDateText = pExpiredDate
            szActivationID = cpActivationId
            validFromDateText = pStartDate
            validUntilNameText = pValidUntilName
            validFromNameText = pValidFromName
            unitNameText = pUnitName
            totalUnitsText = pTotalUnits
            licenseEditionText = pEdition
            gbExceed = False
            dateCount = 0
            elapsedDays = 0
        End If
L0:
        If (Err.Number > 0) Then
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Lets other code raise ActivationComplete on this instance.
    ''' </summary>
    Public Sub OnActivationComplete()
        RaiseEvent ActivationComplete()
    End Sub
    ''' <summary>
    ''' The numeric values matter, since 0 means cancel and callers compare against these names.
    ''' </summary>
    Public Enum CReturn
        AppCancel = 0
        Appeval = 1
        AppFull = 2
        AppNFRLicense = 3
        AppMultiServer = 4
        AppConsultingLicense = 5
    End Enum
    Public Enum ProductInfo
        DocKIT = 0
        Exchange = 1
    End Enum
    ''' <summary>
    ''' Both delegate types are passed through the longer ShowAboutDialog overload to the about
    ''' dialog.
    ''' </summary>
    Public Delegate Sub LicenseActivatedCallback(ByVal activatedLicenseType As Fennodex_LicEvaluation.CReturn)
    Public Delegate Sub AppDataFolderChangeCallback(ByVal oldAppDataPath As String, ByVal newAppDataPath As String)
End Class
End Namespace
