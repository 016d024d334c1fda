' Handles license activation and license-file reading and writing for the product. License data is
' stored as one encrypted line: Deentinf encrypts or decrypts it with a StringCipher keyed from
' GetHomeServer, and the plain text is a list of key-prefixed entries joined by
' LICENSEINFO_SEPARATOR. GetORPutLicenseInfo and its _UTC variant read such a record into ByRef
' fields, or append to it and rewrite it. The activation methods compare the installed
' configuration with a supplied one (product name, major version, activation ID or host name),
' copy it into place, and report a numeric status. SetAppPath_common must run before any call that
' uses gstrConfigFileName, gszAppPath or gstrActivateInfoFileName.
Imports Microsoft.VisualBasic.Compatibility.VB6

Namespace Licensing
    Friend Module LicenseManager
        Public gbOkFlag As Boolean

        ''' <summary>
        ''' Mirrors the shell BROWSEINFO layout, passed by reference to SHBrowseForFolder.
        ''' ActivateDlg fills only hWndOwner and ulFlags, so every other member keeps its zero
        ''' default: no root restriction, no title, no callback.
        ''' </summary>
        Private Structure BrowseInfo
            Dim hWndOwner As Integer
            Dim pIDLRoot As Integer
            Dim pszDisplayName As Integer
            Dim lpszTitle As Integer
            Dim ulFlags As Integer
            Dim lpfnCallback As Integer
            Dim lParam As Integer
            Dim iImage As Integer
        End Structure

        Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        ''' <summary>
        ''' Frees the item ID list that SHBrowseForFolder allocates. ActivateDlg calls it only after
        ''' SHGetPathFromIDList has copied the path out, because the ID list is unusable once freed.
        ''' </summary>
        Private Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal pv As Integer)
        Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
        ''' <summary>
        ''' Writes the folder path into the caller's pre-sized string buffer. That is why
        ''' ActivateDlg fills sOut with MAX_PATH characters before the call.
        ''' </summary>
        Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
        ''' <summary>
        ''' ANSI form of GetLocaleInfo. It writes at most cchData characters of the requested locale
        ''' item into lpLCData, so the buffer must already be that long; GetDateDiffValues passes
        ''' 10-character fixed strings with a count of 10.
        ''' </summary>
        Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer

        ''' <summary>
        ''' Tells the folder dialog to accept only file-system folders, so the returned ID list
        ''' always maps to a real path.
        ''' </summary>
        Private Const BIF_RETURNONLYFSDIRS As Short = 1
        ''' <summary>
        ''' Buffer length for the path returned by SHGetPathFromIDList. It is a field rather than a
        ''' constant, but nothing in this module changes it.
        ''' </summary>
        Private MAX_PATH As Short = 260
        ''' <summary>
        ''' Windows LCType values for the date separator (29) and time separator (30), queried for
        ''' the current user's locale (1024). GetDateDiffValues uses them to rebuild a date string
        ''' that CDate will parse under that locale.
        ''' </summary>
        Private LOCALE_SDATE As Short = 29
        Private LOCALE_STIME As Short = 30
        Private LOCALE_USER_DEFAULT As Short = 1024

        Public gbActivateFullVersion As Boolean
        Public gbDateFlag As Boolean
        Public gnStart As Short
        Public gnTotal As Short
        Public gbExceed As Boolean
        ''' <summary>
        ''' Bare license file name and full folder path. SetAppPath_common sets gszAppPath, and
        ''' CopyConfigToEnvironment joins it with strLicenseFile to get the license record path.
        ''' </summary>
        Public gstrLicenseFileName As String
        Public gszAppPath As String
        Public gszActivationID As String
        Public gstrActivateInfoFileName As String
        ''' <summary>
        ''' Full path of the installed configuration. It is built by SetAppPath_common from
        ''' gszAppPath and strConfigFileName, and is both read as the activation source and
        ''' overwritten when activation succeeds.
        ''' </summary>
        Public gstrConfigFileName As String
        Public bPasswordOk As Boolean
        Public szPassword As String
        Public strPurchaseUrl As String

        ''' <summary>
        ''' Bare file names that SetAppPath_common and CopyConfigToEnvironment combine with the
        ''' application folder. They must be set before SetAppPath_common runs, because the combined
        ''' paths are computed only at that moment.
        ''' </summary>
        Public strConfigFileName As String
        Public strActInfoFileName As String
        Public strLicenseFile As String
        Public iProductCode As ZalvaVik.Fennodex_LicEvaluation.ProductInfo

        Public gstrProductLongName As String
        Public gstrProductShortName As String
        Public gstrProductVersion As String
        ''' <summary>
        ''' Holds the result of the last ActivateProduct_common call, so other code can read it
        ''' after the call returns.
        ''' </summary>
        Public gcrRegdReturnValue As ZalvaVik.Fennodex_LicEvaluation.CReturn
        ''' <summary>
        ''' Configuration file name expected inside a supplied license folder. The activation
        ''' methods append it directly to the folder path, so that path must already end in a
        ''' separator.
        ''' </summary>
        Public gstrProductDestConfigFileName As String
        Public gstrProductLicenseType As String
        Public gstrCurrentNumberOfUnits As String
        Public gstrCopyright As String
        ''' <summary>
        ''' Optional callback. The activation methods invoke it with the CReturn result whenever the
        ''' product name and major version match, whether the activation is accepted or rejected.
        ''' </summary>
        Public gobjLicenseActivationHandler As ZalvaVik.Fennodex_LicEvaluation.LicenseActivatedCallback

        ''' <summary>
        ''' Delimiter placed between entries of a decrypted license record. Every reader splits on
        ''' it and every writer prefixes each new entry with it, so a written record starts with the
        ''' delimiter and its first split element is empty.
        ''' </summary>
        Public LICENSEINFO_SEPARATOR As String = StringTable.Text290()

        ''' <summary>
        ''' Same numbering as the Windows computer-name formats. GetDiffNameFormatForComputer
        ''' returns a name only for ComputerNameDnsFullyQualified.
        ''' </summary>
        Public Enum COMPUTER_NAME_FORMAT
            ComputerNameNetBIOS = 0
            ComputerNameDnsHostname = 1
            ComputerNameDnsDomain = 2
            ComputerNameDnsFullyQualified = 3
            ComputerNamePhysicalNetBIOS = 4
            ComputerNamePhysicalDnsHostname = 5
            ComputerNamePhysicalDnsDomain = 6
            ComputerNamePhysicalDnsFullyQualified = 7
            ComputerNameMax = 8
        End Enum

        ''' <summary>
        ''' Outcome codes for activation and license type. AppCancel is 0, so an unassigned CReturn,
        ''' or a license type that GetEvalFlag_common does not recognise, reads as AppCancel.
        ''' </summary>
        Public Enum CReturn
            AppCancel = 0
            Appeval = 1
            AppFull = 2
            AppNFRLicense = 3
            AppMultiServer = 4
            AppConsultingLicense = 5
        End Enum

        ''' <summary>
        ''' Shows the shell folder picker owned by hWindow. Returns the chosen folder path, or an
        ''' empty string when the user cancels or no ID list comes back.
        ''' </summary>
        Public Function ActivateDlg(ByRef hWindow As Integer) As String
            Dim nOut As String
            Dim WinFENNODEXActDlg As BrowseInfo
            Dim lResult As Integer
            Dim sOut As String
            Dim pos As Short

            lResult = 0
            sOut = ""
            With WinFENNODEXActDlg
                .hWndOwner = hWindow
                .ulFlags = BIF_RETURNONLYFSDIRS
            End With
            lResult = SHBrowseForFolder(WinFENNODEXActDlg)
            ' A nonzero result is an ID list the shell allocated for the chosen folder; zero means
            ' the dialog was cancelled and sOut stays empty.
            If lResult <> 0 Then
                ' Pre-fills a 260-character buffer for the API to write the path into; a shorter
                ' buffer could be overrun.
                sOut = New String(Chr(0), MAX_PATH)
                SHGetPathFromIDList(lResult, sOut)
                CoTaskMemFree(lResult)
                ' Cuts the buffer at the first occurrence of the StringTable.Text265 marker, the
                ' same marker LPSTRToVBString cuts at. If the marker is absent (pos = 0, which If
                ' treats as False), the whole 260-character buffer is returned unchanged.
                pos = InStr(sOut, StringTable.Text265())
                If pos Then
                    sOut = Left(sOut, pos - 1)
                End If
            End If
            nOut = sOut
            ActivateDlg = nOut
        End Function

        ''' <summary>
        ''' Encrypts when iMode is 0 and decrypts for any other value; the readers in this module
        ''' pass 1 and the writers pass 0. A fresh StringCipher is built on every call from the key
        ''' and IV strings of GetHomeServer, converted to UTF-8 bytes, so no cipher state is kept
        ''' between calls.
        ''' </summary>
        Public Function Deentinf(ByVal iMode As Integer, ByVal strInputVal As String) As String
            Dim strKey As String
            Dim strIVDecrypt As String
            Dim KeyByteArr() As Byte
            Dim IVByteArr() As Byte
            Dim ascObj As New System.Text.UTF8Encoding
            Dim objCrypto As StringCipher
            Dim strInSpectorInfo As String

            strKey = ""
            strIVDecrypt = ""
            ' Fills both strings through ByRef, so the key and IV come only from GetHomeServer,
            ' never from the caller.
            GetHomeServer(strKey, strIVDecrypt)

            'Convert strings into arrays of bytes
            KeyByteArr = ascObj.GetBytes(strKey)
            'Convert strings into arrays of bytes
            IVByteArr = ascObj.GetBytes(strIVDecrypt)

            objCrypto = New StringCipher(KeyByteArr, IVByteArr)

            ' Any nonzero mode decrypts, so 2 or -1 behaves exactly like 1.
            If iMode <> 0 Then
                strInSpectorInfo = objCrypto.Decrypt(strInputVal)
            Else
                strInSpectorInfo = objCrypto.Encrypt(strInputVal)
            End If
            objCrypto = Nothing
            Deentinf = strInSpectorInfo
        End Function
        ''' <summary>
        ''' Supplies the cipher key and IV text through ByRef parameters from two fixed StringTable
        ''' entries. Every Deentinf call uses the same pair, which is what lets a record encrypted
        ''' by one method be decrypted by another.
        ''' </summary>
        Public Sub GetHomeServer(ByRef keysr As String, ByRef insr As String)
            keysr = StringTable.Text288()
            insr = StringTable.Text289()
        End Sub
        ''' <summary>
        ''' Reads or rewrites an encrypted license record. strReadFromOption picks the source:
        ''' Text258 treats szConfigFileName itself as encrypted text, NewFileOption creates the file
        ''' when missing, and any other value needs an existing file. strGetORPutOption picks the
        ''' action: GetOption copies parsed fields into the ByRef parameters; PutOption and
        ''' PutTimeOption change the decrypted text and rewrite the file. Results come back only
        ''' through the ByRef parameters.
        ''' </summary>
        Public Function GetORPutLicenseInfo(ByVal strReadFromOption As String, ByVal strGetORPutOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, ByRef strIOOriginal As String, ByRef strIOFirstTime As String, ByRef strIOProductName As String, ByRef strIOProductVersion As String, ByRef strIOProductMajorVersion As String, ByRef strIOProductMinorVersion As String, ByRef strIOLicenseType As String, ByRef strIOLicenseDispName As String, ByRef strIOLicenseDesc As String, ByRef iIOEvalPeriod As Short, ByRef strIOTransactionID As String, ByRef strIOCustomerName As String, ByRef strIOCustomerEmail As String, ByRef strIONumLicense As String, ByRef strIOPurchasedOn As String, ByRef strIOValidUntil As String, ByRef strIOActivationID As String, ByRef strIOValidFrom As String, ByRef strIOValidUntilDisplayName As String, ByRef strIOValidFromDisplayName As String, ByRef strIOUnitDisplayName As String, ByRef strIONumberOfUnits As String, ByRef strIOLicenseEdition As String) As Short
            ' Any runtime error, such as CShort on a non-numeric period, jumps to FunctionError
            ' and leaves the function. The ByRef outputs are assigned together only after parsing,
            ' so an error part way through leaves every caller variable as it was.
            On Error GoTo FunctionError

            Dim sLines As Object
            Dim sEnc As String
            Dim sFileText As String
            Dim sLine As String
            Dim sDecrypted As String

            Dim iarraycount As Short

            Dim nOriginal As String
            Dim nFirstTime As String
            Dim nProductName As String
            Dim nProductVersion As String
            Dim nProductMajorVersion As String
            Dim nProductMinorVersion As String
            Dim nLicenseType As String
            Dim nLicenseDispName As String
            Dim nLicenseDesc As String
            Dim nEvalPeriod As Short
            Dim nTransactionID As String
            Dim nCustomerName As String
            Dim nCustomerEmail As String
            Dim nNumLicense As String
            Dim nPurchasedOn As String
            Dim nValidUntil As String
            Dim nActivationID As String
            Dim nValidFrom As String
            Dim nValidUntilDisplayName As String
            Dim nValidFromDisplayName As String
            Dim nUnitDisplayName As String
            Dim nNumberOfUnits As String
            Dim nLicenseEdition As String

            Dim sVals As String
            ' Fields start empty, and the period starts at 0, so a record that lacks a key still
            ' hands back a defined value for it.
            nOriginal = ""
            nFirstTime = ""
            nProductName = ""
            nProductVersion = ""
            nProductMajorVersion = ""
            nProductMinorVersion = ""
            nLicenseType = ""
            nLicenseDispName = ""
            nLicenseDesc = ""
            nEvalPeriod = 0
            nTransactionID = ""
            nCustomerName = ""
            nCustomerEmail = ""
            nNumLicense = ""
            nPurchasedOn = ""
            nValidUntil = ""
            nActivationID = ""
            nValidFrom = ""
            nValidUntilDisplayName = ""
            nValidFromDisplayName = ""
            nUnitDisplayName = ""
            nNumberOfUnits = ""
            nLicenseEdition = ""

            sEnc = ""
            sVals = ""
            sFileText = ""
            sLine = ""
            sDecrypted = ""

            ' In Text258 mode the "file name" argument is the encrypted text itself; it is
            ' decrypted and scanned for only six keys. The keys are tested with separate If blocks
            ' rather than ElseIf, so each entry is checked against all six, and a later entry
            ' overwrites an earlier value for the same key.
            If strReadFromOption = StringTable.Text258() Then
                sEnc = Deentinf(1, szConfigFileName)
                sLines = Split(sEnc, LICENSEINFO_SEPARATOR)
                ' Split on an empty string gives one empty element, which the sVals <> "" test
                ' skips; so an empty decrypted record leaves every field at its default.
                For iarraycount = LBound(sLines) To UBound(sLines)
                    sVals = ""
                    sVals = sLines(iarraycount)
                    If sVals <> "" Then
                        ' InStr finds the key anywhere in the entry, but the value is taken from
                        ' position Len(key)+1, which assumes the key starts the entry. For
                        ' example, with a 12-character key and an 18-character entry, Mid returns
                        ' characters 13 to 18.
                        If InStr(sVals, StringTable.Text268()) <> 0 Then
                            nProductName = Mid(sVals, Len(StringTable.Text268()) + 1)
                        End If
                        If InStr(sVals, StringTable.Text269()) <> 0 Then
                            nProductMajorVersion = Mid(sVals, Len(StringTable.Text269()) + 1)
                        End If
                        If InStr(sVals, StringTable.Text270()) <> 0 Then
                            nProductMinorVersion = Mid(sVals, Len(StringTable.Text270()) + 1)
                        End If
                        If InStr(sVals, StringTable.Text271()) <> 0 Then
                            nLicenseType = Mid(sVals, Len(StringTable.Text271()) + 1)
                        End If
                        If InStr(sVals, StringTable.Text274()) <> 0 Then
                            ' CShort raises on non-numeric text or values outside -32768..32767,
                            ' which sends control to FunctionError with no outputs assigned.
                            nEvalPeriod = CShort(Mid(sVals, Len(StringTable.Text274()) + 1))
                        End If
                        If InStr(sVals, StringTable.Text280()) <> 0 Then
                            nActivationID = Mid(sVals, Len(StringTable.Text280()) + 1)
                        End If
                    End If
                Next
            Else
                ' NewFileOption opens a missing file for Append, which creates it empty; the read
                ' loop then finds EOF at once and the decrypted text is the decryption of an empty
                ' string.
                If strReadFromOption = StringTable.NewFileOption() Then
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        FileOpen(1, szConfigFileName, OpenMode.Append, OpenAccess.Default)
                    Else
                        FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    End If
                Else
                    If Not System.IO.File.Exists(szConfigFileName) Then
                        ' With the plain file option a missing file ends the call immediately: no
                        ' file is opened and no ByRef output is touched.
                        Exit Function
                    Else
                        FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                    End If
                End If

                ' Joins all lines without line breaks. Writers emit the encrypted record as a
                ' single PrintLine, so normally one line is read back; extra lines would be glued
                ' onto it before decryption.
                While Not EOF(1)
                    sLine = LineInput(1)
                    sFileText = sFileText & sLine
                    sLine = ""
                End While
                ' File number 1 is shared by every method in this module, so it is closed before
                ' decryption to leave it free for the rewrite below and for
                ' CopyConfigToEnvironment.
                FileClose(1)
                sDecrypted = Deentinf(1, sFileText)
                ' Each entry is matched against the keys in this ElseIf order, and only the first
                ' matching key is used. The order matters if one key's text occurs inside
                ' another's entry. Each branch drops a fixed number of leading characters that
                ' must equal its key length: Mid(sVals, 11, Len(sVals) - 10) on a 25-character
                ' entry returns characters 11 to 25.
                If strGetORPutOption = StringTable.GetOption() Then
                    sLines = Split(sDecrypted, LICENSEINFO_SEPARATOR)
                    For iarraycount = LBound(sLines) To UBound(sLines)
                        sVals = sLines(iarraycount)
                        If InStr(sVals, StringTable.Text266()) <> 0 Then
                            sVals = Mid(sVals, 11, Len(sVals) - 10)
                            ' Original, first-time and product-name values keep their first
                            ' non-empty occurrence because of the = "" guard. Every other field
                            ' takes the last non-empty occurrence, since later matches simply
                            ' overwrite it.
                            If sVals <> "" And nOriginal = "" Then
                                nOriginal = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text267()) <> 0 Then
                            sVals = Mid(sVals, 11, Len(sVals) - 10)
                            If sVals <> "" And nFirstTime = "" Then
                                nFirstTime = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text268()) <> 0 Then
                            sVals = Mid(sVals, 13, Len(sVals) - 12)
                            If sVals <> "" And nProductName = "" Then
                                nProductName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text269()) <> 0 Then
                            sVals = Mid(sVals, 21, Len(sVals) - 20)
                            If sVals <> "" Then
                                nProductMajorVersion = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text270()) <> 0 Then
                            sVals = Mid(sVals, 21, Len(sVals) - 20)
                            If sVals <> "" Then
                                nProductMinorVersion = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text271()) <> 0 Then
                            sVals = Mid(sVals, 13, Len(sVals) - 12)
                            If sVals <> "" Then
                                nLicenseType = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text272()) <> 0 Then
                            sVals = Mid(sVals, 17, Len(sVals) - 16)
                            If sVals <> "" Then
                                nLicenseDispName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text273()) <> 0 Then
                            sVals = Mid(sVals, 13, Len(sVals) - 12)
                            If sVals <> "" Then
                                nLicenseDesc = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text274()) <> 0 Then
                            sVals = Mid(sVals, 18, Len(sVals) - 17)
                            If sVals <> "" Then
                                ' The eval period is the only numeric field; after trimming, a
                                ' non-numeric value raises and ends the call through the error
                                ' handler.
                                nEvalPeriod = CShort(Trim(sVals))
                            End If
                        ElseIf InStr(sVals, StringTable.Text275()) <> 0 Then
                            sVals = Mid(sVals, 14, Len(sVals) - 13)
                            If sVals <> "" Then
                                nCustomerName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text276()) <> 0 Then
                            sVals = Mid(sVals, 15, Len(sVals) - 14)
                            If sVals <> "" Then
                                nCustomerEmail = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text277()) <> 0 Then
                            sVals = Mid(sVals, 12, Len(sVals) - 11)
                            If sVals <> "" Then
                                nNumLicense = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text278()) <> 0 Then
                            sVals = Mid(sVals, 13, Len(sVals) - 12)
                            If sVals <> "" Then
                                nPurchasedOn = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text279()) <> 0 Then
                            sVals = Mid(sVals, 12, Len(sVals) - 11)
                            If sVals <> "" Then
                                nValidUntil = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text280()) <> 0 Then
                            sVals = Mid(sVals, 14, Len(sVals) - 13)
                            If sVals <> "" Then
                                nActivationID = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text281()) <> 0 Then
                            sVals = Mid(sVals, 11, Len(sVals) - 10)
                            If sVals <> "" Then
                                nValidFrom = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text282()) <> 0 Then
                            sVals = Mid(sVals, 23, Len(sVals) - 22)
                            If sVals <> "" Then
                                nValidUntilDisplayName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text283()) <> 0 Then
                            sVals = Mid(sVals, 22, Len(sVals) - 21)
                            If sVals <> "" Then
                                nValidFromDisplayName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text284()) <> 0 Then
                            sVals = Mid(sVals, 17, Len(sVals) - 16)
                            If sVals <> "" Then
                                nUnitDisplayName = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text285()) <> 0 Then
                            sVals = Mid(sVals, 10, Len(sVals) - 9)
                            If sVals <> "" Then
                                nNumberOfUnits = Trim(sVals)
                            End If
                        ElseIf InStr(sVals, StringTable.Text286()) <> 0 Then
                            sVals = Mid(sVals, 16, Len(sVals) - 15)
                            If sVals <> "" Then
                                nLicenseEdition = Trim(sVals)
                            End If
                        End If
                        ' Clears the entry holder so that no text carries over to the next
                        ' iteration.
                        sVals = ""
                    Next
                End If
            End If

            ' Every output is assigned in one block, only on the Get path, so the Put options
            ' leave all ByRef parameters unchanged.
            If strGetORPutOption = StringTable.GetOption() Then
                strIOOriginal = nOriginal
                strIOFirstTime = nFirstTime
                strIOProductName = nProductName
                strIOProductVersion = nProductVersion
                strIOProductMajorVersion = nProductMajorVersion
                strIOProductMinorVersion = nProductMinorVersion
                strIOLicenseType = nLicenseType
                strIOLicenseDispName = nLicenseDispName
                strIOLicenseDesc = nLicenseDesc
                iIOEvalPeriod = nEvalPeriod
                strIOTransactionID = nTransactionID
                strIOCustomerName = nCustomerName
                strIOCustomerEmail = nCustomerEmail
                strIONumLicense = nNumLicense
                strIOPurchasedOn = nPurchasedOn
                strIOValidUntil = nValidUntil
                strIOActivationID = nActivationID
                strIOValidFrom = nValidFrom
                strIOValidUntilDisplayName = nValidUntilDisplayName
                strIOValidFromDisplayName = nValidFromDisplayName
                strIOUnitDisplayName = nUnitDisplayName
                strIONumberOfUnits = nNumberOfUnits
                strIOLicenseEdition = nLicenseEdition
            ElseIf strGetORPutOption = StringTable.PutOption() Or strGetORPutOption = StringTable.PutTimeOption() Then
                FileClose(1)
                FileOpen(1, szConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

                ' PutOption appends two entries: the source product name, and the activation ID
                ' prefixed with the Text280 key that the parser above reads. A later Get therefore
                ' finds the new ID; because that field keeps its last occurrence, the appended ID
                ' overrides any earlier one.
                If strReadFromOption = StringTable.FileOption() Then
                    If strGetORPutOption = StringTable.PutOption() Then
                        sDecrypted = sDecrypted & LICENSEINFO_SEPARATOR & szSrcProductName

                        sDecrypted = sDecrypted & LICENSEINFO_SEPARATOR & StringTable.Text280() & strIOActivationID

                    ElseIf strGetORPutOption = StringTable.PutTimeOption() Then
                        ' PutTimeOption replaces every occurrence of the text passed as
                        ' strIOOriginal with strIOFirstTime anywhere in the decrypted record, not
                        ' just inside one entry.
                        sDecrypted = Replace(sDecrypted, strIOOriginal, strIOFirstTime)
                    End If

                ElseIf strReadFromOption = StringTable.NewFileOption() Then
                    ' For a new file the caller's original value is appended as a separate entry
                    ' after whatever was already there, which may be nothing.
                    sDecrypted = sDecrypted & LICENSEINFO_SEPARATOR & strIOOriginal
                End If
                ' Re-encrypts the whole record and writes it as one line, the form the read loop
                ' expects.
                PrintLine(1, Deentinf(0, sDecrypted))

                FileClose(1)
            End If
' Reached both on the error jump and by falling through after normal completion. Err().Number is 0
' on the normal path, so either way the function simply ends.
FunctionError:
            If Err().Number > 0 Then
                Exit Function
            End If
        End Function
        ''' <summary>
        ''' Same record format and field rules as GetORPutLicenseInfo, but the encrypted record can
        ''' also come from, and go back to, the ByRef strings szConfigFileText (Text258) or
        ''' szLicenseFileText (LicenseTextOption) instead of a file. The selected source is
        ''' decrypted once and parsed with the full ElseIf key chain in every mode. A Put writes the
        ''' re-encrypted record back to the same place it was read from.
        ''' </summary>
        Public Function GetORPutLicenseInfo_UTC(ByVal strReadFromOption As String, ByVal strGetORPutOption As String, ByVal szConfigFileName As String, ByRef szConfigFileText As String, ByRef szLicenseFileText As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, ByRef strIOOriginal As String, ByRef strIOFirstTime As String, ByRef strIOProductName As String, ByRef strIOProductVersion As String, ByRef strIOProductMajorVersion As String, ByRef strIOProductMinorVersion As String, ByRef strIOLicenseType As String, ByRef strIOLicenseDispName As String, ByRef strIOLicenseDesc As String, ByRef iIOEvalPeriod As Short, ByRef strIOTransactionID As String, ByRef strIOCustomerName As String, ByRef strIOCustomerEmail As String, ByRef strIONumLicense As String, ByRef strIOPurchasedOn As String, ByRef strIOValidUntil As String, ByRef strIOActivationID As String, ByRef strIOValidFrom As String, ByRef strIOValidUntilDisplayName As String, ByRef strIOValidFromDisplayName As String, ByRef strIOUnitDisplayName As String, ByRef strIONumberOfUnits As String, ByRef strIOLicenseEdition As String) As Short
            On Error GoTo FunctionError

            Dim sLines As Object
            Dim sEnc As String

            Dim iarraycount As Short

            Dim nOriginal As String
            Dim nFirstTime As String
            Dim nProductName As String
            Dim nProductVersion As String
            Dim nProductMajorVersion As String
            Dim nProductMinorVersion As String
            Dim nLicenseType As String
            Dim nLicenseDispName As String
            Dim nLicenseDesc As String
            Dim nEvalPeriod As Short
            Dim nTransactionID As String
            Dim nCustomerName As String
            Dim nCustomerEmail As String
            Dim nNumLicense As String
            Dim nPurchasedOn As String
            Dim nValidUntil As String
            Dim nActivationID As String
            Dim nValidFrom As String
            Dim nValidUntilDisplayName As String
            Dim nValidFromDisplayName As String
            Dim nUnitDisplayName As String
            Dim nNumberOfUnits As String
            Dim nLicenseEdition As String

            nOriginal = ""
            nFirstTime = ""
            nProductName = ""
            nProductVersion = ""
            nProductMajorVersion = ""
            nProductMinorVersion = ""
            nLicenseType = ""
            nLicenseDispName = ""
            nLicenseDesc = ""
            nEvalPeriod = 0
            nTransactionID = ""
            nCustomerName = ""
            nCustomerEmail = ""
            nNumLicense = ""
            nPurchasedOn = ""
            nValidUntil = ""
            nActivationID = ""
            nValidFrom = ""
            nValidUntilDisplayName = ""
            nValidFromDisplayName = ""
            nUnitDisplayName = ""
            nNumberOfUnits = ""
            nLicenseEdition = ""

            sEnc = ""
            Dim sVals As String = ""
            Dim sDestination As String = ""
            Dim sFileText As String = ""
            Dim sLine As String = ""

            ' Picks where the encrypted record comes from. An option that matches none of these
            ' cases leaves sEnc empty, so the empty string is decrypted and a Get returns all
            ' defaults.
            Select Case strReadFromOption
                Case StringTable.Text258()
                    sEnc = szConfigFileText

                Case StringTable.LicenseTextOption()
                    sEnc = szLicenseFileText

                Case StringTable.FileOption(), StringTable.NewFileOption()

                    If strReadFromOption = StringTable.NewFileOption() Then
                        If Not System.IO.File.Exists(szConfigFileName) Then
                            FileOpen(1, szConfigFileName, OpenMode.Append, OpenAccess.Default)
                        Else
                            FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                        End If
                    Else
                        If Not System.IO.File.Exists(szConfigFileName) Then
                            ' A missing file under the plain file option exits before
                            ' FunctionError, so unlike other errors it shows no message box and
                            ' leaves every output untouched.
                            Exit Function
                        Else
                            FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                        End If
                    End If
                    While Not EOF(1)
                        sLine = LineInput(1)
                        sFileText = sFileText & sLine
                        sLine = ""
                    End While
                    FileClose(1)
                    sEnc = sFileText
            End Select

            ' Decrypted once here for every source, so the Get parse and the Put edits both work
            ' on the same plain text.
            sDestination = Deentinf(1, sEnc)

            If strGetORPutOption = StringTable.GetOption() Then
                sLines = Split(sDestination, LICENSEINFO_SEPARATOR)
                For iarraycount = LBound(sLines) To UBound(sLines)
                    sVals = sLines(iarraycount)
                    If InStr(sVals, StringTable.Text266()) <> 0 Then
                        sVals = Mid(sVals, 11, Len(sVals) - 10)
                        If sVals <> "" And nOriginal = "" Then
                            nOriginal = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text267()) <> 0 Then
                        sVals = Mid(sVals, 11, Len(sVals) - 10)
                        If sVals <> "" And nFirstTime = "" Then
                            nFirstTime = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text268()) <> 0 Then
                        sVals = Mid(sVals, 13, Len(sVals) - 12)
                        If sVals <> "" And nProductName = "" Then
                            nProductName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text269()) <> 0 Then
                        sVals = Mid(sVals, 21, Len(sVals) - 20)
                        If sVals <> "" Then
                            nProductMajorVersion = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text270()) <> 0 Then
                        sVals = Mid(sVals, 21, Len(sVals) - 20)
                        If sVals <> "" Then
                            nProductMinorVersion = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text271()) <> 0 Then
                        sVals = Mid(sVals, 13, Len(sVals) - 12)
                        If sVals <> "" Then
                            nLicenseType = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text272()) <> 0 Then
                        sVals = Mid(sVals, 17, Len(sVals) - 16)
                        If sVals <> "" Then
                            nLicenseDispName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text273()) <> 0 Then
                        sVals = Mid(sVals, 13, Len(sVals) - 12)
                        If sVals <> "" Then
                            nLicenseDesc = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text274()) <> 0 Then
                        sVals = Mid(sVals, 18, Len(sVals) - 17)
                        If sVals <> "" Then
                            nEvalPeriod = CShort(Trim(sVals))
                        End If
                    ElseIf InStr(sVals, StringTable.Text275()) <> 0 Then
                        sVals = Mid(sVals, 14, Len(sVals) - 13)
                        If sVals <> "" Then
                            nCustomerName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text276()) <> 0 Then
                        sVals = Mid(sVals, 15, Len(sVals) - 14)
                        If sVals <> "" Then
                            nCustomerEmail = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text277()) <> 0 Then
                        sVals = Mid(sVals, 12, Len(sVals) - 11)
                        If sVals <> "" Then
                            nNumLicense = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text278()) <> 0 Then
                        sVals = Mid(sVals, 13, Len(sVals) - 12)
                        If sVals <> "" Then
                            nPurchasedOn = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text279()) <> 0 Then
                        sVals = Mid(sVals, 12, Len(sVals) - 11)
                        If sVals <> "" Then
                            nValidUntil = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text280()) <> 0 Then
                        sVals = Mid(sVals, 14, Len(sVals) - 13)
                        If sVals <> "" Then
                            nActivationID = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text281()) <> 0 Then
                        sVals = Mid(sVals, 11, Len(sVals) - 10)
                        If sVals <> "" Then
                            nValidFrom = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text282()) <> 0 Then
                        sVals = Mid(sVals, 23, Len(sVals) - 22)
                        If sVals <> "" Then
                            nValidUntilDisplayName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text283()) <> 0 Then
                        sVals = Mid(sVals, 22, Len(sVals) - 21)
                        If sVals <> "" Then
                            nValidFromDisplayName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text284()) <> 0 Then
                        sVals = Mid(sVals, 17, Len(sVals) - 16)
                        If sVals <> "" Then
                            nUnitDisplayName = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text285()) <> 0 Then
                        sVals = Mid(sVals, 10, Len(sVals) - 9)
                        If sVals <> "" Then
                            nNumberOfUnits = Trim(sVals)
                        End If
                    ElseIf InStr(sVals, StringTable.Text286()) <> 0 Then
                        sVals = Mid(sVals, 16, Len(sVals) - 15)
                        If sVals <> "" Then
                            nLicenseEdition = Trim(sVals)
                        End If
                    End If
                    sVals = ""
                Next
            End If

            If strGetORPutOption = StringTable.GetOption() Then
                strIOOriginal = nOriginal
                strIOFirstTime = nFirstTime
                strIOProductName = nProductName
                strIOProductVersion = nProductVersion
                strIOProductMajorVersion = nProductMajorVersion
                strIOProductMinorVersion = nProductMinorVersion
                strIOLicenseType = nLicenseType
                strIOLicenseDispName = nLicenseDispName
                strIOLicenseDesc = nLicenseDesc
                iIOEvalPeriod = nEvalPeriod
                strIOTransactionID = nTransactionID
                strIOCustomerName = nCustomerName
                strIOCustomerEmail = nCustomerEmail
                strIONumLicense = nNumLicense
                strIOPurchasedOn = nPurchasedOn
                strIOValidUntil = nValidUntil
                strIOActivationID = nActivationID
                strIOValidFrom = nValidFrom
                strIOValidUntilDisplayName = nValidUntilDisplayName
                strIOValidFromDisplayName = nValidFromDisplayName
                strIOUnitDisplayName = nUnitDisplayName
                strIONumberOfUnits = nNumberOfUnits
                strIOLicenseEdition = nLicenseEdition
            ElseIf strGetORPutOption = StringTable.PutOption() Or strGetORPutOption = StringTable.PutTimeOption() Then
                ' Text258 is handled like the file option here: PutOption appends the product name
                ' and a Text280-keyed activation ID, and PutTimeOption replaces the original text.
                ' NewFileOption and LicenseTextOption instead append the caller's original value
                ' as one more entry.
                Select Case strReadFromOption
                    Case StringTable.FileOption(), StringTable.Text258()
                        If strGetORPutOption = StringTable.PutOption() Then
                            sDestination = sDestination & LICENSEINFO_SEPARATOR & szSrcProductName
                            sDestination = sDestination & LICENSEINFO_SEPARATOR & StringTable.Text280() & strIOActivationID
                        ElseIf strGetORPutOption = StringTable.PutTimeOption() Then
                            sDestination = Replace(sDestination, strIOOriginal, strIOFirstTime)

                        End If
                    Case StringTable.NewFileOption(), StringTable.LicenseTextOption()
                        sDestination = sDestination & LICENSEINFO_SEPARATOR & strIOOriginal
                End Select


                sEnc = Deentinf(0, sDestination)


                ' The record goes back to the same place it was read from. File options truncate
                ' and rewrite the configuration file under a write lock; the text options hand the
                ' encrypted string back to the caller through the matching ByRef parameter.
                If strReadFromOption = StringTable.FileOption() Or strReadFromOption = StringTable.NewFileOption() Then

                    FileClose(1)
                    FileOpen(1, szConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

                    PrintLine(1, sEnc)

                    FileClose(1)
                ElseIf strReadFromOption = StringTable.Text258() Then
                    szConfigFileText = sEnc
                ElseIf strReadFromOption = StringTable.LicenseTextOption() Then
                    szLicenseFileText = sEnc
                End If
            End If
            ' Keeps the normal path out of the handler below, which would otherwise show a message
            ' box after a successful run.
            Exit Function
FunctionError:
            ' Unlike GetORPutLicenseInfo, an error here is shown to the user, with the error
            ' description and a StringTable title, before the function exits with all outputs
            ' unassigned.
            MsgBox(Err().Description, MsgBoxStyle.Information, StringTable.Text287())
            If Err().Number > 0 Then
                Exit Function
            End If
        End Function
        ''' <summary>
        ''' True when a non-empty date lies before today. UntilDiffOrder computes the date minus
        ''' today, so any negative year, month or day difference means it has passed. For example,
        ''' yesterday gives a day difference of -1, so True; today gives 0, so False. An empty
        ''' string means no expiry and returns False, and so does an unparseable date, whose
        ''' differences stay at 0.
        ''' </summary>
        Public Function IsValidUntilReached(ByVal strValidUntilDate As String) As Boolean
            Dim lDateDiff As Short
            Dim lMonthDiff As Short
            Dim lYearDiff As Short

            If strValidUntilDate = "" Then
                IsValidUntilReached = False

            Else
                GetDateDiffValues(strValidUntilDate, StringTable.UntilDiffOrder(), lDateDiff, lMonthDiff, lYearDiff)
                If lYearDiff < 0 Or lMonthDiff < 0 Or lDateDiff < 0 Then
                    IsValidUntilReached = True
                Else
                    IsValidUntilReached = False
                End If
            End If
        End Function
        ''' <summary>
        ''' True when a non-empty date is today or earlier. FromDiffOrder computes today minus the
        ''' date, so a start date of today gives 0 and counts as started, while tomorrow gives -1
        ''' and returns False. An empty string returns False, unlike IsValidUntilReached, where
        ''' empty means not expired.
        ''' </summary>
        Public Function IsValidFromStarted(ByVal strValidFromDate As String) As Boolean
            Dim lDateDiff As Short
            Dim lMonthDiff As Short
            Dim lYearDiff As Short

            If strValidFromDate = "" Then
                IsValidFromStarted = False

            Else
                GetDateDiffValues(strValidFromDate, StringTable.FromDiffOrder(), lDateDiff, lMonthDiff, lYearDiff)
                If lYearDiff < 0 Or lMonthDiff < 0 Or lDateDiff < 0 Then
                    IsValidFromStarted = False
                Else
                    IsValidFromStarted = True
                End If
            End If
        End Function
        ''' <summary>
        ''' Parses strInputDate as month, day and year, with an optional hour and minute after
        ''' StringTable.PartSeparator, and writes day, month and year differences (plus hour and
        ''' minute when asked) through ByRef. UntilDiffOrder gives target minus now; any other order
        ''' gives now minus target. Because of On Error Resume Next, a failing step is skipped: the
        ''' differences it would have set keep the caller's values, yet the function still returns
        ''' True. Empty input returns False without touching the outputs.
        ''' </summary>
        Public Function GetDateDiffValues(ByVal strInputDate As String, ByVal strDiffOrder As String, ByRef lDateDiff As Short, ByRef lMonthDiff As Short, ByRef lYearDiff As Short, Optional ByRef lHourDiff As Integer = 0, Optional ByRef lMinuteDiff As Integer = 0) As Boolean
            On Error Resume Next

            Dim sRefDate As FixedLengthString
            Dim sReturnValue As FixedLengthString
            Dim sDateSeparator As String
            Dim sTimeSeparator As String
            Dim sInputDateVal As Object
            Dim sDateValF As Object
            Dim sTimeValF As Object
            Dim sValue As String

            Dim lLen As Integer
            Dim lRetLen As Integer

            ' Ten-character buffers for GetLocaleInfo; lLen and lRetLen below pass the same
            ' capacity to the API.
            sRefDate = New FixedLengthString(10)
            sReturnValue = New FixedLengthString(10)

            If strInputDate = "" Then
                Exit Function
            End If

            lRetLen = 10
            lLen = 10

            GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_SDATE, sReturnValue.Value, lLen)
            GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STIME, sRefDate.Value, lRetLen)
            ' Keeps only the text before the Text265 marker in each buffer. If the marker is
            ' missing, LPSTRToVBString returns an empty separator.
            sDateSeparator = LPSTRToVBString(sReturnValue.Value)
            sTimeSeparator = LPSTRToVBString(sRefDate.Value)
            ' The first part is split into month, day and year fields and the optional second part
            ' into hour and minute; any seconds field is ignored. An input without the part
            ' separator gives UBound 0 and takes the date-only branch.
            sInputDateVal = Split(strInputDate, StringTable.PartSeparator())
            sDateValF = Split(sInputDateVal(0), StringTable.DatePartSeparator())
            If UBound(sInputDateVal) > 0 Then
                sTimeValF = Split(sInputDateVal(1), StringTable.TimePartSeparator())
                ' Rebuilds the date as month name, day and year joined by the user's locale date
                ' separator, so CDate does not have to guess whether the day or the month comes
                ' first. For example, a month field of "3" becomes MonthName(3), the locale's name
                ' for the third month. A month outside 1 to 12 makes MonthName fail, and under
                ' Resume Next sValue is then left unset.
                sValue = MonthName(CInt(sDateValF(0))) & sDateSeparator & sDateValF(1) & sDateSeparator & sDateValF(2) & StringTable.PartSeparator() & sTimeValF(0) & sTimeSeparator & sTimeValF(1)
            Else
                sValue = MonthName(CInt(sDateValF(0))) & sDateSeparator & sDateValF(1) & sDateSeparator & sDateValF(2)
            End If

            ' Day, month and year differences use .Date on both sides, so the time of day never
            ' affects them; hour and minute differences use the full times. DateDiff counts
            ' boundaries crossed: a target just after the next midnight gives a day difference of
            ' 1 even if it is only minutes away.
            If strDiffOrder = StringTable.UntilDiffOrder() Then
                lDateDiff = DateDiff(DateInterval.Day, Now.Date, CDate(sValue).Date)
                lMonthDiff = DateDiff(DateInterval.Month, Now.Date, CDate(sValue).Date)
                lYearDiff = DateDiff(DateInterval.Year, Now.Date, CDate(sValue).Date)
                lHourDiff = DateDiff(DateInterval.Hour, Now, CDate(sValue))
                lMinuteDiff = DateDiff(DateInterval.Minute, Now, CDate(sValue))
            Else
                lDateDiff = DateDiff(DateInterval.Day, CDate(sValue).Date, Now.Date)
                lMonthDiff = DateDiff(DateInterval.Month, CDate(sValue).Date, Now.Date)
                lYearDiff = DateDiff(DateInterval.Year, CDate(sValue).Date, Now.Date)
                lHourDiff = DateDiff(DateInterval.Hour, CDate(sValue), Now)
                lMinuteDiff = DateDiff(DateInterval.Minute, CDate(sValue), Now)
            End If
            GetDateDiffValues = True
        End Function
        ''' <summary>
        ''' Returns the text before the first Text265 marker. When the marker is absent it returns
        ''' an empty string, not the input, so callers get nothing rather than an unterminated
        ''' buffer.
        ''' </summary>
        Public Function LPSTRToVBString(ByVal s As String) As String
            Dim l As Integer

            l = InStr(s, StringTable.Text265())
            If l > 0 Then
                LPSTRToVBString = Left(s, l - 1)
            Else
                LPSTRToVBString = ""
            End If
        End Function
        ''' <summary>
        ''' Reads the installed configuration at gstrConfigFileName and returns its activation ID,
        ''' or an empty string. The read goes through GetORPutLicenseInfo with FileOption and
        ''' GetOption; a missing file or a parse error there leaves sActID empty, so an empty string
        ''' comes back. SetAppPath_common must have set gstrConfigFileName first.
        ''' </summary>
        Public Function GetIDFromCFG_common(ByVal szProductName As String, ByVal szVersion As String) As String
            On Error GoTo ErrHandler

            Dim sActID As String
            Dim sProdName As String = ""

            sActID = ""

            Dim sOriginal As String = ""
            Dim sFirstTime As String = ""
            Dim sProductName As String = ""
            Dim sProductVersion As String = ""
            Dim sProductMajorVersion As String = ""
            Dim sProductMinorVersion As String = ""
            Dim sLicenseType As String = ""
            Dim sLicenseDispName As String = ""
            Dim sLicenseDesc As String = ""
            Dim iEvalPeriod As Short = 0
            Dim sTransactionID As String = ""
            Dim sCustomerName As String = ""
            Dim sCustomerEmail As String = ""
            Dim sNumLicense As String = ""
            Dim sPurchasedOn As String = ""
            Dim sValidUntil As String = ""
            Dim sValidFrom As String = ""
            Dim sValidUntilDisplayName As String = ""
            Dim sValidFromDisplayName As String = ""
            Dim sUnitDisplayName As String = ""
            Dim sNumberOfUnits As String = ""
            Dim sLicenseEdition As String = ""

            GetORPutLicenseInfo(StringTable.FileOption(), StringTable.GetOption(), gstrConfigFileName, szProductName, szVersion, sOriginal, sFirstTime, sProductName, sProductVersion, sProductMajorVersion, sProductMinorVersion, sLicenseType, sLicenseDispName, sLicenseDesc, iEvalPeriod, sTransactionID, sCustomerName, sCustomerEmail, sNumLicense, sPurchasedOn, sValidUntil, sActID, sValidFrom, sValidUntilDisplayName, sValidFromDisplayName, sUnitDisplayName, sNumberOfUnits, sLicenseEdition)
' Reached by falling through after the read as well as on an error; with Err().Number at 0 the
' activation ID is returned.
ErrHandler:
            If Err().Number > 0 Then
                GetIDFromCFG_common = ""
                Exit Function
            End If

            GetIDFromCFG_common = sActID
        End Function
        ''' <summary>
        ''' Builds the full configuration and activation-info paths from the application folder,
        ''' adding StringTable.PathSeparatorText only when the folder does not already end with it.
        ''' For example, a folder "base" gives "base" + separator + name, while "base" + separator
        ''' gives the same result without a doubled separator. An empty folder changes nothing, so
        ''' earlier paths stay in force.
        ''' </summary>
        Public Sub SetAppPath_common(ByVal szAppPath As String)
            If szAppPath <> "" Then
                If Right(szAppPath, 1) <> StringTable.PathSeparatorText() Then
                    gstrConfigFileName = szAppPath & StringTable.PathSeparatorText() & strConfigFileName
                    gstrActivateInfoFileName = szAppPath & StringTable.PathSeparatorText() & strActInfoFileName
                Else
                    gstrConfigFileName = szAppPath & strConfigFileName
                    gstrActivateInfoFileName = szAppPath & strActInfoFileName
                End If
                gszAppPath = szAppPath
            End If
        End Sub
        ''' <summary>
        ''' Compares the installed configuration (source, gstrConfigFileName) with the one in
        ''' strLicenseFilePath (destination), then copies it into place or refuses. The status shown
        ''' is 1 when accepted, 2 when the destination has no license type or a different product
        ''' name, 3 for a different major version, 4 for an activation-ID or host mismatch, and 0
        ''' when the destination file is missing. retVal is set to 1 only when accepted and is
        ''' otherwise left unchanged.
        ''' </summary>
        Public Function ActivateProduct_common(ByVal szProductName As String, ByVal szVersion As String, ByVal strReadFromOption As String, ByVal strLicenseFilePath As String, ByRef retVal As Integer) As CReturn
            Dim sConfigFileStatus As Boolean
            Dim sFileFoundStatus As Boolean
            Dim activateinfo As CReturn
            Dim iStatus As Short
            Dim iLicenseFlag As Short

            Dim strSrcOriginal As String
            Dim strSrcFirstTime As String
            Dim strSrcProductName As String
            Dim strSrcProductVersion As String
            Dim strSrcProductMajorVersion As String
            Dim strSrcProductMinorVersion As String
            Dim strSrcLicenseType As String
            Dim strSrcLicenseDispName As String
            Dim strSrcLicenseDesc As String
            Dim iSrcEvalPeriod As Short
            Dim strSrcTransactionID As String
            Dim strSrcCustomerName As String
            Dim strSrcCustomerEmail As String
            Dim strSrcNumLicense As String
            Dim strSrcPurchasedOn As String
            Dim strSrcValidUntil As String
            Dim strSrcActivationID As String
            Dim strSrcValidFrom As String
            Dim strSrcValidUntilDisplayName As String
            Dim strSrcValidFromDisplayName As String
            Dim strSrcUnitDisplayName As String
            Dim strSrcNumberOfUnits As String
            Dim strSrcLicenseEdition As String
            Dim strDestOriginal As String
            Dim strDestFirstTime As String
            Dim strDestProductName As String
            Dim strDestProductVersion As String
            Dim strDestProductMajorVersion As String
            Dim strDestProductMinorVersion As String
            Dim strDestLicenseType As String
            Dim strDestLicenseDispName As String
            Dim strDestLicenseDesc As String
            Dim iDestEvalPeriod As Short
            Dim strDestTransactionID As String
            Dim strDestCustomerName As String
            Dim strDestCustomerEmail As String
            Dim strDestNumLicense As String
            Dim strDestPurchasedOn As String
            Dim strDestValidUntil As String
            Dim strDestActivationID As String
            Dim strDestValidFrom As String
            Dim strDestValidUntilDisplayName As String
            Dim strDestValidFromDisplayName As String
            Dim strDestUnitDisplayName As String
            Dim strDestNumberOfUnits As String
            Dim strDestLicenseEdition As String
            Dim strSourceCustomerState As String
            Dim strDestCustomerState As String
            Dim strComputerName As String
            Dim lMessageText As String

            Dim strDestConfigFileName As String

            strSrcProductName = ""
            strDestProductName = ""
            strSrcProductMajorVersion = ""
            strDestProductMajorVersion = ""
            strSrcProductMinorVersion = ""
            strDestProductMinorVersion = ""
            strSrcLicenseType = ""
            strDestLicenseType = ""
            strSrcActivationID = ""
            strDestActivationID = ""
            strSourceCustomerState = ""
            strDestCustomerState = ""
            lMessageText = ""
            ' The folder and the file name are joined with no separator added, so
            ' strLicenseFilePath must already end with one.
            strDestConfigFileName = strLicenseFilePath & gstrProductDestConfigFileName

            ' Clears any stale error, so the Err().Description check below can only add text for
            ' an error raised since this point.
            Err().Clear()
            ' For the Text258 option the destination is treated as text, so the file-existence
            ' check is skipped.
            If strReadFromOption = StringTable.Text258() Then
                sConfigFileStatus = True
            Else
                If System.IO.File.Exists(strDestConfigFileName) = False Then
                    lMessageText = StringTable.Text262()

                    If Err().Description <> "" Then
                        lMessageText = Err().Description & StringTable.Text002() & lMessageText
                    End If

                    MsgBox(lMessageText, MsgBoxStyle.Exclamation, gstrProductLongName & StringTable.Text264())
                    ' With no destination file everything below is skipped: iStatus stays 0 and
                    ' the result stays AppCancel, so the caller sees this box and then the
                    ' status-0 box from DisplayMessage.
                    sConfigFileStatus = False
                Else
                    sConfigFileStatus = True
                End If
            End If
            If sConfigFileStatus = True Then
                ' The source is always read from the installed file; the destination is read with
                ' whatever option the caller passed. Both reads fill separate Src and Dest
                ' variable sets.
                GetORPutLicenseInfo(StringTable.FileOption(), StringTable.GetOption(), gstrConfigFileName, szProductName, szVersion, strSrcOriginal, strSrcFirstTime, strSrcProductName, strSrcProductVersion, strSrcProductMajorVersion, strSrcProductMinorVersion, strSrcLicenseType, strSrcLicenseDispName, strSrcLicenseDesc, iSrcEvalPeriod, strSrcTransactionID, strSrcCustomerName, strSrcCustomerEmail, strSrcNumLicense, strSrcPurchasedOn, strSrcValidUntil, strSrcActivationID, strSrcValidFrom, strSrcValidUntilDisplayName, strSrcValidFromDisplayName, strSrcUnitDisplayName, strSrcNumberOfUnits, strSrcLicenseEdition)
                GetORPutLicenseInfo(strReadFromOption, StringTable.GetOption(), strDestConfigFileName, szProductName, szVersion, strDestOriginal, strDestFirstTime, strDestProductName, strDestProductVersion, strDestProductMajorVersion, strDestProductMinorVersion, strDestLicenseType, strDestLicenseDispName, strDestLicenseDesc, iDestEvalPeriod, strDestTransactionID, strDestCustomerName, strDestCustomerEmail, strDestNumLicense, strDestPurchasedOn, strDestValidUntil, strDestActivationID, strDestValidFrom, strDestValidUntilDisplayName, strDestValidFromDisplayName, strDestUnitDisplayName, strDestNumberOfUnits, strDestLicenseEdition)

                ' Default result taken from the source license type. Passing Appeval means a trial
                ' source maps to Appeval, and an unknown or empty type maps to AppCancel.
                activateinfo = GetEvalFlag_common(strSrcLicenseType, CReturn.Appeval)
                If strDestLicenseType = "" Then
                    iStatus = 2
                Else

                    If strDestLicenseType = StringTable.LicenseTypeFull() Or strDestLicenseType = StringTable.LicenseTypeNfr() Or strDestLicenseType = StringTable.LicenseTypeConsulting() Then
                        If strSrcActivationID <> "" Then
                            strSourceCustomerState = Mid(strSrcActivationID, 1, 1) & Mid(strSrcActivationID, 3, 1) & Mid(strSrcActivationID, 5, 1) & Mid(strSrcActivationID, 7, 1) & Mid(strSrcActivationID, 9, 1)
                        End If

                        If strDestActivationID <> "" Then
                            strDestCustomerState = Mid(strDestActivationID, 1, 1) & Mid(strDestActivationID, 3, 1) & Mid(strDestActivationID, 5, 1) & Mid(strDestActivationID, 7, 1) & Mid(strDestActivationID, 9, 1)
                        End If

                    End If

                    ' Product name and major version must match exactly, and case-sensitively,
                    ' before any activation ID is checked; the minor version is never compared.
                    If strDestProductName = strSrcProductName Then
                        If strDestProductMajorVersion = strSrcProductMajorVersion Then
                            sFileFoundStatus = True
                            strComputerName = ""

                            ' A full license is accepted when the destination has no activation ID
                            ' or its ID equals the source ID ignoring case. Otherwise the
                            ' destination ID is compared, again ignoring case, with this machine's
                            ' fully qualified host name. iLicenseFlag stays 0, so no license
                            ' record is written.
                            If strDestLicenseType = StringTable.LicenseTypeFull() Then

                                If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strSrcActivationID) Then
                                    sFileFoundStatus = True
                                Else
                                    sFileFoundStatus = False
                                    strComputerName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                                    If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strComputerName) Then
                                        sFileFoundStatus = True
                                    Else
                                        sFileFoundStatus = False
                                    End If
                                End If
                            ElseIf strDestLicenseType = StringTable.LicenseTypeNfr() Or strDestLicenseType = StringTable.LicenseTypeConsulting() Then
                                iLicenseFlag = 1

                                If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strSrcActivationID) Then
                                    sFileFoundStatus = True
                                Else
                                    sFileFoundStatus = False
                                    strComputerName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                                    If LCase(strDestActivationID) = LCase(strComputerName) Then
                                        sFileFoundStatus = True
                                    Else
                                        sFileFoundStatus = False
                                    End If
                                End If
                            ElseIf strDestLicenseType = StringTable.LicenseTypeTrial() Then
                                iLicenseFlag = 1
                            End If
                            If sFileFoundStatus = True Then
                                ' Overwrites the installed configuration from the destination
                                ' folder and, when iLicenseFlag is 1, writes an encrypted license
                                ' record that includes iDestEvalPeriod.
                                CopyConfigToEnvironment(iLicenseFlag, strReadFromOption, strLicenseFilePath, strDestProductName, iDestEvalPeriod)
                                iStatus = 1
                                retVal = 1
                                ' On success the result is recomputed from the destination license
                                ' type, so an accepted full destination over a trial source yields
                                ' AppFull.
                                activateinfo = GetEvalFlag_common(strDestLicenseType, CReturn.Appeval)
                            Else
                                ' On a mismatch the result stays based on the source license type
                                ' and nothing is copied.
                                iStatus = 4

                                activateinfo = GetEvalFlag_common(strSrcLicenseType, CReturn.Appeval)
                            End If
                            ' Notified only when the name and version matched, for both outcomes;
                            ' status 2 and 3 return without calling the handler.
                            If Not gobjLicenseActivationHandler Is Nothing Then
                                gobjLicenseActivationHandler.Invoke(activateinfo)
                            End If
                            sFileFoundStatus = False
                        Else
                            iStatus = 3
                        End If
                    Else
                        iStatus = 2
                    End If
                End If
            End If

            ' A status box is always shown, including status 0 after the missing-file message.
            DisplayMessage(iStatus)
            gcrRegdReturnValue = activateinfo
            ActivateProduct_common = activateinfo
        End Function
        ''' <summary>
        ''' Same comparison and status codes as ActivateProduct_common, but both records are read
        ''' with the caller's strReadFromOption and may come from the text parameters. showDialog
        ''' decides whether message boxes appear, and the final message text always comes back in
        ''' strActionResultMessage. On success the configuration, and the license record when
        ''' needed, are written either to files or into strSrcConfigFileText and
        ''' strSrcLicenseFileText.
        ''' </summary>
        Public Function ActivateProduct_common_UTC(ByVal showDialog As Boolean, ByVal strProductName As String, ByVal strVersion As String, ByVal strReadFromOption As String, ByVal strLicenseKeyFilePath As String, ByRef strSrcConfigFileText As String, ByVal strDestConfigFileText As String, ByRef strSrcLicenseFileText As String, ByVal strDestLicenseFileText As String, ByRef strActionResultMessage As String, ByRef retVal As Integer) As CReturn
            Dim sConfigFileStatus As Boolean
            Dim sFileFoundStatus As Boolean
            Dim activateinfo As CReturn
            Dim iStatus As Short
            Dim iLicenseFlag As Short

            Dim strSrcOriginal As String
            Dim strSrcFirstTime As String
            Dim strSrcProductName As String
            Dim strSrcProductVersion As String
            Dim strSrcProductMajorVersion As String
            Dim strSrcProductMinorVersion As String
            Dim strSrcLicenseType As String
            Dim strSrcLicenseDispName As String
            Dim strSrcLicenseDesc As String
            Dim iSrcEvalPeriod As Short
            Dim strSrcTransactionID As String
            Dim strSrcCustomerName As String
            Dim strSrcCustomerEmail As String
            Dim strSrcNumLicense As String
            Dim strSrcPurchasedOn As String
            Dim strSrcValidUntil As String
            Dim strSrcActivationID As String
            Dim strSrcValidFrom As String
            Dim strSrcValidUntilDisplayName As String
            Dim strSrcValidFromDisplayName As String
            Dim strSrcUnitDisplayName As String
            Dim strSrcNumberOfUnits As String
            Dim strSrcLicenseEdition As String
            Dim strDestOriginal As String
            Dim strDestFirstTime As String
            Dim strDestProductName As String
            Dim strDestProductVersion As String
            Dim strDestProductMajorVersion As String
            Dim strDestProductMinorVersion As String
            Dim strDestLicenseType As String
            Dim strDestLicenseDispName As String
            Dim strDestLicenseDesc As String
            Dim iDestEvalPeriod As Short
            Dim strDestTransactionID As String
            Dim strDestCustomerName As String
            Dim strDestCustomerEmail As String
            Dim strDestNumLicense As String
            Dim strDestPurchasedOn As String
            Dim strDestValidUntil As String
            Dim strDestActivationID As String
            Dim strDestValidFrom As String
            Dim strDestValidUntilDisplayName As String
            Dim strDestValidFromDisplayName As String
            Dim strDestUnitDisplayName As String
            Dim strDestNumberOfUnits As String
            Dim strDestLicenseEdition As String

            Dim strSourceCustomerState As String
            Dim strDestCustomerState As String
            Dim strComputerName As String
            Dim strMessage As String
            Dim lMsgBoxStyle As MsgBoxStyle

            Dim strDestConfigFileName As String
            Dim strSrcConfigFileName As String

            strMessage = ""
            strSrcProductName = ""
            strDestProductName = ""
            strSrcProductMajorVersion = ""
            strDestProductMajorVersion = ""
            strSrcProductMinorVersion = ""
            strDestProductMinorVersion = ""
            strSrcLicenseType = ""
            strDestLicenseType = ""
            strSrcActivationID = ""
            strDestActivationID = ""
            strSourceCustomerState = ""
            strDestCustomerState = ""

            strSrcConfigFileName = gstrConfigFileName
            ' As in ActivateProduct_common, the destination path is the folder plus the file name
            ' with no separator inserted.
            strDestConfigFileName = strLicenseKeyFilePath & gstrProductDestConfigFileName

            Err().Clear()
            If strReadFromOption = StringTable.Text258() Then
                sConfigFileStatus = True
            ElseIf strReadFromOption = StringTable.LicenseTextOption() Then
                sConfigFileStatus = True
            Else
                If System.IO.File.Exists(strDestConfigFileName) = False Then
                    ' This missing-file text is replaced at the end by the status-0 message from
                    ' MsgFor_ActionStatus, so it reaches the user only through the dialog shown
                    ' here.
                    strActionResultMessage = StringTable.Text262()

                    If Err().Description <> "" Then
                        strActionResultMessage = Err().Description & StringTable.Text002() & strActionResultMessage
                    End If

                    If showDialog Then
                        MsgBox(strActionResultMessage, MsgBoxStyle.Exclamation, gstrProductLongName & StringTable.Text263())
                    End If
                    sConfigFileStatus = False
                Else
                    sConfigFileStatus = True
                End If
            End If
            If sConfigFileStatus = True Then
                ' The source uses the caller's option too, so with the text options the source
                ' record comes from strSrcConfigFileText or strSrcLicenseFileText, not from
                ' gstrConfigFileName.
                GetORPutLicenseInfo_UTC(strReadFromOption, StringTable.GetOption(), strSrcConfigFileName, strSrcConfigFileText, strSrcLicenseFileText, strProductName, strVersion, strSrcOriginal, strSrcFirstTime, strSrcProductName, strSrcProductVersion, strSrcProductMajorVersion, strSrcProductMinorVersion, strSrcLicenseType, strSrcLicenseDispName, strSrcLicenseDesc, iSrcEvalPeriod, strSrcTransactionID, strSrcCustomerName, strSrcCustomerEmail, strSrcNumLicense, strSrcPurchasedOn, strSrcValidUntil, strSrcActivationID, strSrcValidFrom, strSrcValidUntilDisplayName, strSrcValidFromDisplayName, strSrcUnitDisplayName, strSrcNumberOfUnits, strSrcLicenseEdition)
                ' The destination texts are passed ByVal into this method, so nothing the reader
                ' does to them reaches the caller.
                GetORPutLicenseInfo_UTC(strReadFromOption, StringTable.GetOption(), strDestConfigFileName, strDestConfigFileText, strDestLicenseFileText, strProductName, strVersion, strDestOriginal, strDestFirstTime, strDestProductName, strDestProductVersion, strDestProductMajorVersion, strDestProductMinorVersion, strDestLicenseType, strDestLicenseDispName, strDestLicenseDesc, iDestEvalPeriod, strDestTransactionID, strDestCustomerName, strDestCustomerEmail, strDestNumLicense, strDestPurchasedOn, strDestValidUntil, strDestActivationID, strDestValidFrom, strDestValidUntilDisplayName, strDestValidFromDisplayName, strDestUnitDisplayName, strDestNumberOfUnits, strDestLicenseEdition)

                activateinfo = GetEvalFlag_common(strSrcLicenseType, CReturn.Appeval)
                If strDestLicenseType = "" Then
                    iStatus = 2
                Else

                    If strDestLicenseType = StringTable.LicenseTypeFull() Or strDestLicenseType = StringTable.LicenseTypeNfr() Or strDestLicenseType = StringTable.LicenseTypeConsulting() Then
                        If strSrcActivationID <> "" Then
                            strSourceCustomerState = Mid(strSrcActivationID, 1, 1) & Mid(strSrcActivationID, 3, 1) & Mid(strSrcActivationID, 5, 1) & Mid(strSrcActivationID, 7, 1) & Mid(strSrcActivationID, 9, 1)
                        End If

                        If strDestActivationID <> "" Then
                            strDestCustomerState = Mid(strDestActivationID, 1, 1) & Mid(strDestActivationID, 3, 1) & Mid(strDestActivationID, 5, 1) & Mid(strDestActivationID, 7, 1) & Mid(strDestActivationID, 9, 1)
                        End If

                    End If

                    If strDestProductName = strSrcProductName Then
                        If strDestProductMajorVersion = strSrcProductMajorVersion Then
                            sFileFoundStatus = True
                            strComputerName = ""

                            If strDestLicenseType = StringTable.LicenseTypeFull() Then

                                If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strSrcActivationID) Then
                                    sFileFoundStatus = True
                                Else
                                    sFileFoundStatus = False
                                    strComputerName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                                    If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strComputerName) Then
                                        sFileFoundStatus = True
                                    Else
                                        sFileFoundStatus = False
                                    End If
                                End If
                            ElseIf strDestLicenseType = StringTable.LicenseTypeNfr() Or strDestLicenseType = StringTable.LicenseTypeConsulting() Then
                                iLicenseFlag = 1

                                If strDestActivationID = "" Or LCase(strDestActivationID) = LCase(strSrcActivationID) Then
                                    sFileFoundStatus = True
                                Else
                                    sFileFoundStatus = False
                                    strComputerName = GetDiffNameFormatForComputer(COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified)
                                    If LCase(strDestActivationID) = LCase(strComputerName) Then
                                        sFileFoundStatus = True
                                    Else
                                        sFileFoundStatus = False
                                    End If
                                End If
                            ElseIf strDestLicenseType = StringTable.LicenseTypeTrial() Then
                                iLicenseFlag = 1
                            End If
                            If sFileFoundStatus = True Then
                                Dim sDestnLocChk As String = ""
                                Dim sDestnLocText As String = ""

                                ' Picks where the accepted configuration goes. With no source
                                ' configuration text the target is the file system, copying from
                                ' strLicenseKeyFilePath. Otherwise the target is in memory
                                ' (Text258), with the destination configuration text as the data
                                ' to copy.
                                If strSrcConfigFileText = "" Then
                                    sDestnLocChk = StringTable.FileOption()
                                    sDestnLocText = strLicenseKeyFilePath
                                Else
                                    sDestnLocChk = StringTable.Text258()
                                    sDestnLocText = strDestConfigFileText
                                End If
                                ' Uses the overload that writes to text or files.
                                ' strReadFromOption decides whether sDestnLocText is taken as
                                ' configuration text or as a folder to copy the file from.
                                CopyConfigToEnvironment(iLicenseFlag, sDestnLocChk, strReadFromOption, sDestnLocText, strSrcConfigFileText, strSrcLicenseFileText, strDestProductName, iDestEvalPeriod)
                                iStatus = 1
                                retVal = 1
                                activateinfo = GetEvalFlag_common(strDestLicenseType, CReturn.Appeval)
                            Else
                                iStatus = 4

                                activateinfo = GetEvalFlag_common(strSrcLicenseType, CReturn.Appeval)
                            End If
                            If Not gobjLicenseActivationHandler Is Nothing Then
                                gobjLicenseActivationHandler.Invoke(activateinfo)
                            End If
                            sFileFoundStatus = False
                        Else
                            iStatus = 3
                        End If
                    Else
                        iStatus = 2
                    End If
                End If
            End If
            ' The messages for statuses 2 to 4 come from different StringTable entries (Text251 to
            ' Text253) than DisplayMessage uses (Text255 to Text257); the icon mapping is the
            ' same.
            strMessage = MsgFor_ActionStatus(iStatus, lMsgBoxStyle)
            strActionResultMessage = strMessage
            If showDialog Then
                MsgBox(strMessage, lMsgBoxStyle, gstrProductLongName)
            End If
            ActivateProduct_common_UTC = activateinfo
        End Function
        ''' <summary>
        ''' Maps a license-type string to a CReturn. Multi, full, NFR and consulting map to fixed
        ''' codes. Trial passes appflag through when it is AppFull or Appeval and gives AppCancel
        ''' for anything else: for example, a trial with Appeval returns Appeval. Any other string,
        ''' empty included, matches no Case and returns AppCancel, the zero default.
        ''' </summary>
        Public Function GetEvalFlag_common(ByVal strInputLicenseType As String, ByVal appflag As CReturn) As CReturn
            Select Case strInputLicenseType
                Case StringTable.LicenseTypeMulti()
                    GetEvalFlag_common = CReturn.AppMultiServer
                Case StringTable.LicenseTypeFull()
                    GetEvalFlag_common = CReturn.AppFull
                Case StringTable.LicenseTypeNfr()
                    GetEvalFlag_common = CReturn.AppNFRLicense
                Case StringTable.LicenseTypeTrial()
                    If appflag = CReturn.AppFull Then
                        GetEvalFlag_common = CReturn.AppFull
                    ElseIf appflag = CReturn.Appeval Then
                        GetEvalFlag_common = CReturn.Appeval
                    Else
                        GetEvalFlag_common = CReturn.AppCancel
                    End If
                Case StringTable.LicenseTypeConsulting()
                    GetEvalFlag_common = CReturn.AppConsultingLicense
            End Select
        End Function
        ''' <summary>
        ''' Installs a configuration and optionally writes the license record. With the Text258
        ''' option strSource is the configuration text and is written to gstrConfigFileName;
        ''' otherwise strSource is a folder, and the file named gstrProductDestConfigFileName in it
        ''' is copied over the installed configuration. When iLicenseFlag is 1, an encrypted license
        ''' record is written to gszAppPath plus strLicenseFile.
        ''' </summary>
        Private Sub CopyConfigToEnvironment(ByVal iLicenseFlag As Short, ByVal strSourceOption As String, ByVal strSource As String, Optional ByVal strActivationDate As String = "", Optional ByVal iEvalPeriod As Short = 0)
            Dim strConfigToLicense As String
            Dim sLicEncInfo As String

            If strSourceOption = StringTable.Text258() Then
                FileClose(1)
                FileOpen(1, gstrConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
                PrintLine(1, strSource)
            Else
                FileCopy(strSource & gstrProductDestConfigFileName, gstrConfigFileName)
            End If

            ' Closes file number 1 after either branch, so the shared file number is free before
            ' the license record is opened on it.
            FileClose(1)

            If (iLicenseFlag = 1) Then
                ' Always inserts a separator between gszAppPath and the file name, unlike
                ' SetAppPath_common, which skips it when the folder already ends with one.
                strConfigToLicense = gszAppPath & StringTable.PathSeparatorText() & strLicenseFile

                FileClose(1)
                FileOpen(1, strConfigToLicense, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
                sLicEncInfo = ""
                ' Each entry is prefixed by the separator, so the record begins with an empty
                ' element when split. The Short period is concatenated as decimal text: 30 becomes
                ' EvalPeriodKey, then "30", then EntryTerminator. Three fixed StringTable entries
                ' follow the period and date entries.
                sLicEncInfo = sLicEncInfo & LICENSEINFO_SEPARATOR & StringTable.EvalPeriodKey() & iEvalPeriod & StringTable.EntryTerminator()
                sLicEncInfo = sLicEncInfo & LICENSEINFO_SEPARATOR & StringTable.ActivationDateKey() & strActivationDate & StringTable.EntryTerminator()
                sLicEncInfo = sLicEncInfo & LICENSEINFO_SEPARATOR & StringTable.Text259()
                sLicEncInfo = sLicEncInfo & LICENSEINFO_SEPARATOR & StringTable.Text260()
                sLicEncInfo = sLicEncInfo & LICENSEINFO_SEPARATOR & StringTable.Text261()
                ' Encrypted with mode 0 and written as one line, matching the single-line form the
                ' readers join and decrypt.
                PrintLine(1, Deentinf(0, sLicEncInfo))
                FileClose(1)

            End If
        End Sub
        ''' <summary>
        ''' Text-aware form of the other overload. When strReadFromOption is Text258, strSource is
        ''' configuration text and goes either into strConfigFileText (text targets) or onto
        ''' gstrConfigFileName (file targets). Otherwise the file is copied from the folder in
        ''' strSource, whatever the target. The license record is built exactly as in the other
        ''' overload, encrypted once, then stored in strLicenseFileText or written to the license
        ''' file according to strTargetOption.
        ''' </summary>
        Private Sub CopyConfigToEnvironment(ByVal iLicenseFlag As Short, ByVal strTargetOption As String, ByVal strReadFromOption As String, ByVal strSource As String, ByRef strConfigFileText As String, ByRef strLicenseFileText As String, Optional ByVal strActivationDate As String = "", Optional ByVal iEvalPeriod As Short = 0)
            Dim strConfigToLicense As String

            Dim Temp As String

            If strReadFromOption = StringTable.Text258() Then
                If strTargetOption = StringTable.Text258() Or strTargetOption = StringTable.LicenseTextOption() Then
                    strConfigFileText = strSource
                ElseIf strTargetOption = StringTable.FileOption() Or strTargetOption = StringTable.NewFileOption() Then
                    FileClose(1)
                    FileOpen(1, gstrConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
                    PrintLine(1, strSource)
                    FileClose(1)
                End If
            Else
                FileCopy(strSource & gstrProductDestConfigFileName, gstrConfigFileName)
            End If


            If (iLicenseFlag = 1) Then

                Temp = ""
                Temp = Temp & LICENSEINFO_SEPARATOR & StringTable.EvalPeriodKey() & iEvalPeriod & StringTable.EntryTerminator()
                Temp = Temp & LICENSEINFO_SEPARATOR & StringTable.ActivationDateKey() & strActivationDate & StringTable.EntryTerminator()
                Temp = Temp & LICENSEINFO_SEPARATOR & StringTable.Text259()
                Temp = Temp & LICENSEINFO_SEPARATOR & StringTable.Text260()
                Temp = Temp & LICENSEINFO_SEPARATOR & StringTable.Text261()

                ' Encrypted before the target is chosen, so the text handed back and the text
                ' written to disk are the same encrypted record.
                Temp = Deentinf(0, Temp)
                If strTargetOption = StringTable.Text258() Or strTargetOption = StringTable.LicenseTextOption() Then
                    strLicenseFileText = Temp
                ElseIf strTargetOption = StringTable.FileOption() Or strTargetOption = StringTable.NewFileOption() Then
                    strConfigToLicense = gszAppPath & StringTable.PathSeparatorText() & strLicenseFile

                    FileClose(1)
                    FileOpen(1, strConfigToLicense, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
                    PrintLine(1, Temp)
                    FileClose(1)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Shows the message for an activation status code: 0 and 1 with the information icon, 2 to
        ''' 4 as critical, and any other value with the exclamation icon and a generic text.
        ''' </summary>
        Private Sub DisplayMessage(ByVal iStatus As Short)

            Select Case iStatus
                Case 0
                    MsgBox(StringTable.Text249(), MsgBoxStyle.Information, gstrProductLongName)
                Case 1
                    MsgBox(StringTable.Text250(), MsgBoxStyle.Information, gstrProductLongName)
                Case 2
                    MsgBox(StringTable.Text255(), MsgBoxStyle.Critical, gstrProductLongName)
                Case 3
                    MsgBox(StringTable.Text256(), MsgBoxStyle.Critical, gstrProductLongName)
                Case 4
                    MsgBox(StringTable.Text257(), MsgBoxStyle.Critical, gstrProductLongName)
                Case Else
                    MsgBox(StringTable.Text254(), MsgBoxStyle.Exclamation, gstrProductLongName)
            End Select
        End Sub

        ''' <summary>
        ''' Same status-to-icon mapping as DisplayMessage, but it returns the text and hands the
        ''' style back through lMsgBoxStyle so the caller decides whether to show a box.
        ''' </summary>
        Private Function MsgFor_ActionStatus(ByVal iStatus As Short, ByRef lMsgBoxStyle As MsgBoxStyle) As String
            Dim retMessage As String

            Select Case iStatus
                Case 0
                    retMessage = StringTable.Text249()
                    lMsgBoxStyle = MsgBoxStyle.Information
                Case 1
                    retMessage = StringTable.Text250()
                    lMsgBoxStyle = MsgBoxStyle.Information
                Case 2
                    retMessage = StringTable.Text251()
                    lMsgBoxStyle = MsgBoxStyle.Critical
                Case 3
                    retMessage = StringTable.Text252()
                    lMsgBoxStyle = MsgBoxStyle.Critical
                Case 4
                    retMessage = StringTable.Text253()
                    lMsgBoxStyle = MsgBoxStyle.Critical
                Case Else
                    retMessage = StringTable.Text254()
                    lMsgBoxStyle = MsgBoxStyle.Exclamation
            End Select
            MsgFor_ActionStatus = retMessage
        End Function
        ''' <summary>
        ''' Picks per-product display texts by short name, accepting each listed alias. It sets the
        ''' normalized short name, an extra license description and a current-usage description
        ''' through ByRef. The total-unit and unit-name parameters are ByVal, so the defaults filled
        ''' in for them affect only the description strings built here, never the caller's values.
        ''' </summary>
        Public Function GetProductCommonInfo(ByVal strInputProductShortName As String, ByVal strInputProductLongName As String, ByVal strInputCurrentNumberOfUnits As String, ByVal strOutputTotalNumberOfUnits As String, ByVal strOutputUnitDisplayName As String, ByVal iOutputEvalPeriod As Short, ByRef strShortNamewithoutsuffix As String, ByRef strAddlLicenseDescription As String, ByRef strCurrentItemStatusDescription As String) As String
            Select Case strInputProductShortName
                Case StringTable.ProductAlias01(), StringTable.ProductName01()
                    strShortNamewithoutsuffix = StringTable.ProductName01()
                    strAddlLicenseDescription = StringTable.ProductName01()
                    strCurrentItemStatusDescription = ""
                Case StringTable.ProductName02()
                    strShortNamewithoutsuffix = StringTable.ProductName02()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount01()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    ' The description is a prefix, then the unit count, PartSeparator, the unit
                    ' name and a closing TextSeparator. For example, a total of "5" with a unit
                    ' name "U" gives prefix + "5" + separator + "U" + separator.
                    strAddlLicenseDescription = StringTable.LicenseDescription01() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.TextSeparator()
                    strCurrentItemStatusDescription = ""
                Case StringTable.ProductName03()
                    strShortNamewithoutsuffix = StringTable.ProductName03()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount02()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    strAddlLicenseDescription = StringTable.LicenseDescription01() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.TextSeparator()
                    strCurrentItemStatusDescription = ""
                Case StringTable.ProductName04(), StringTable.ProductAlias04()
                    strShortNamewithoutsuffix = StringTable.ProductName04()
                    strAddlLicenseDescription = StringTable.ProductName04()
                    strCurrentItemStatusDescription = ""
                Case StringTable.ProductName05(), StringTable.ProductAlias05a(), StringTable.ProductAlias05b(), StringTable.ProductAlias05c()
                    strShortNamewithoutsuffix = StringTable.ProductName05()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount01()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    strAddlLicenseDescription = StringTable.LicenseDescription02() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.TextSeparator()
                    strCurrentItemStatusDescription = ""
                Case StringTable.ProductName06(), StringTable.ProductAlias06a(), StringTable.ProductAlias06b(), StringTable.ProductAlias06c()
                    strShortNamewithoutsuffix = StringTable.ProductName06()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount03()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName02()
                    End If
                    ' Adds the evaluation period, a Short concatenated as decimal text, between
                    ' two StringTable fragments after the unit name.
                    strAddlLicenseDescription = StringTable.LicenseDescription03() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text214() & iOutputEvalPeriod & StringTable.Text215()
                    ' Describes current use as the current count, InUseText, then the total and
                    ' unit name, then the period. For example, a current count of "3" and a total
                    ' of "10" read as 3 of 10 units in use.
                    strCurrentItemStatusDescription = StringTable.Text216() & strInputCurrentNumberOfUnits & StringTable.InUseText() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text217() & iOutputEvalPeriod & StringTable.Text218()
                Case StringTable.Text219(), StringTable.Text220(), StringTable.Text221(), StringTable.Text222()
                    strShortNamewithoutsuffix = StringTable.Text219()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount03()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName02()
                    End If
                    strAddlLicenseDescription = StringTable.Text223() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text224() & iOutputEvalPeriod & StringTable.Text215()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text225(), StringTable.Text226()
                    strShortNamewithoutsuffix = StringTable.Text225()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount03()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.Text227()
                    End If
                    strAddlLicenseDescription = StringTable.Text228() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text229() & iOutputEvalPeriod & StringTable.Text215()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text230(), StringTable.Text231()
                    strShortNamewithoutsuffix = StringTable.Text230()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount03()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.Text227()
                    End If
                    strAddlLicenseDescription = StringTable.Text232() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text233() & iOutputEvalPeriod & StringTable.Text215()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text234()
                    strShortNamewithoutsuffix = StringTable.Text234()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount03()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName02()
                    End If
                    strAddlLicenseDescription = StringTable.Text235() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text236() & iOutputEvalPeriod & StringTable.Text215()
                    strCurrentItemStatusDescription = StringTable.Text237() & strInputCurrentNumberOfUnits & StringTable.InUseText() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text217() & iOutputEvalPeriod & StringTable.Text218()
                Case StringTable.Text238()
                    strShortNamewithoutsuffix = StringTable.Text238()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount02()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    strAddlLicenseDescription = StringTable.LicenseDescription01() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text239()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text240()
                    strShortNamewithoutsuffix = StringTable.Text240()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount01()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    strAddlLicenseDescription = StringTable.LicenseDescription01() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.TextSeparator()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text241()
                    ' Here the normalized name comes from a different table entry than the one
                    ' matched, unlike the other cases, which return the matched name itself.
                    strShortNamewithoutsuffix = StringTable.Text242()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount02()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.DefaultUnitName01()
                    End If
                    strAddlLicenseDescription = StringTable.LicenseDescription01() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.TextSeparator()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text243()
                    strShortNamewithoutsuffix = StringTable.Text243()
                    strAddlLicenseDescription = StringTable.Text244()
                    strCurrentItemStatusDescription = ""
                Case StringTable.Text245()
                    strShortNamewithoutsuffix = StringTable.Text245()
                    If strOutputTotalNumberOfUnits = "" Then
                        strOutputTotalNumberOfUnits = StringTable.DefaultUnitCount04()
                    End If
                    If strOutputUnitDisplayName = "" Then
                        strOutputUnitDisplayName = StringTable.Text246()
                    End If
                    strAddlLicenseDescription = StringTable.Text247() & strOutputTotalNumberOfUnits & StringTable.PartSeparator() & strOutputUnitDisplayName & StringTable.Text248()
                    strCurrentItemStatusDescription = ""
                ' Unknown names pass through unchanged with no extra description. The status
                ' description is not assigned in this case, so the caller's value is kept.
                Case Else
                    strShortNamewithoutsuffix = strInputProductShortName
                    strAddlLicenseDescription = ""
            End Select
        End Function
        ''' <summary>
        ''' Declared without a return type, so it returns Object, holding a String here. Only
        ''' ComputerNameDnsFullyQualified produces a name; every other format returns an empty
        ''' string.
        ''' </summary>
        Public Function GetDiffNameFormatForComputer(ByVal index As COMPUTER_NAME_FORMAT)
            Dim sReturn As String
            Dim sHostName As String
            Dim sDomainName As String
            sReturn = ""
            Select Case index
                Case COMPUTER_NAME_FORMAT.ComputerNameNetBIOS
                    'NetBios Local computer name
                Case COMPUTER_NAME_FORMAT.ComputerNameDnsHostname
                Case COMPUTER_NAME_FORMAT.ComputerNameDnsDomain
                Case COMPUTER_NAME_FORMAT.ComputerNameDnsFullyQualified
                    ' The fully qualified name is the host name joined to the domain name with
                    ' StringTable.TextSeparator, unless the host name already contains the domain.
                    ' For example, host "pc1" with domain "lab" gives "pc1" + separator + "lab".
                    ' With an empty domain, Contains("") is True, so the bare host name is
                    ' returned.
                    sDomainName = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
                    sHostName = System.Net.Dns.GetHostName

                    If sHostName.Contains(sDomainName) = False Then
                        sReturn = sHostName & StringTable.TextSeparator() & sDomainName
                    Else
                        sReturn = sHostName
                    End If

                Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalNetBIOS
                    'NetBios Local computer name
                Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsHostname
                Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsDomain
                Case COMPUTER_NAME_FORMAT.ComputerNamePhysicalDnsFullyQualified
                Case COMPUTER_NAME_FORMAT.ComputerNameMax
            End Select
            GetDiffNameFormatForComputer = sReturn
        End Function

    End Module
End Namespace
