' Stores, decodes and validates product license keys, and shows an about dialog describing the
' license state. LicenseCheck takes name, user and key from the shared fields, or from the current
' user's registry when all three are empty, and passes the key to LicenseCheckInternal. That
' function checks length and check character, decodes the trial type and issue date embedded at
' fixed positions, and compares the remaining characters with a hash-derived base key built from
' the stored name and user. GetLicenseKey builds keys in the same layout, so any layout change
' must be made on both sides.
Imports Microsoft.Win32

''' <summary>
''' Licensing. 
''' </summary>
Public NotInheritable Class License

    Private Sub New()
        ' Prevent instantiation
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A key is the 19-character base key with six single characters inserted at these positions,
    ''' applied in ascending order so earlier inserts do not shift later ones: 19 grows to 25, and
    ''' the check character at 24 lands at the end.
    ''' </summary>
    Private Const SerialKeyLen As Integer = 25
    Private Const BaseKeyLen As Integer = 19
    Private Const PosStrTrial As Integer = 2
    Private Const PosStrDay As Integer = 6
    Private Const PosStrMonth As Integer = 10
    Private Const PosStrYear1 As Integer = 14
    Private Const PosStrYear2 As Integer = 18
    Private Const PosStrCheck As Integer = 24
    ''' <summary>
    ''' Each encoded field is the index of one character in this table, so a field can hold values 0
    ''' to 35.
    ''' </summary>
    Private Const CodeTable As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Private Shared m_LicenseName As String = ""
    Private Shared m_LicenseUser As String = ""
    Private Shared m_LicenseKey As String = ""
    ''' <summary>
    ''' Once set, every later LicenseCheck call returns immediately, so the dialog is shown at most
    ''' once per process.
    ''' </summary>
    Private Shared m_LicenseChecked As Boolean = False

    ''' <summary>
    ''' Reads the license if needed, validates it and shows one frmAbout dialog for a missing,
    ''' invalid, expired or limited-trial license. A valid non-trial or year-trial key shows
    ''' nothing.
    ''' </summary>
    Friend Shared Sub LicenseCheck()
        Dim regKey As RegistryKey = Nothing
        Dim expired As Boolean = False
        Dim iDays As Integer = 0
        Dim oType As TrialModeEnum = TrialModeEnum.NoTrial
        Dim frm As frmAbout = Nothing
        Dim s As String = ""
        Try
            If m_LicenseChecked Then Exit Sub
            ' Check license from registry
            If m_LicenseName.Length = 0 And m_LicenseUser.Length = 0 And m_LicenseKey.Length = 0 Then
                ' The registry is read only when name, user and key are all empty, so values
                ' assigned through the public properties beforehand take precedence over the
                ' registry.
                regKey = Registry.CurrentUser.OpenSubKey("Software\BrareVia d.o.o\NetThumbnail", False)
                If regKey IsNot Nothing Then
                    m_LicenseName = regKey.GetValue("name", "").ToString
                    m_LicenseUser = regKey.GetValue("user", "").ToString
                    m_LicenseKey = regKey.GetValue("key", "").ToString
                End If
            End If
            ' All three values must be present. This also guarantees that GetBaseKey, called
            ' later, does not throw for an empty name or user.
            If m_LicenseName.Length = 0 Or m_LicenseUser.Length = 0 Or m_LicenseKey.Length = 0 Then
                frm = New frmAbout
                frm.LabMessage.Text = "This is a trial version of NetThumbnail"
                frm.ShowDialog()
            Else
                If LicenseCheckInternal(m_LicenseKey, oType, expired, iDays) Then
                    If expired Then
                        frm = New frmAbout
                        frm.LabMessage.Text = "NetThumbnail license has expired"
                        frm.ShowDialog()
                    ElseIf oType <> TrialModeEnum.NoTrial AndAlso oType <> TrialModeEnum.TrialYear Then
                        frm = New frmAbout
                        frm.LabMessage.Text = "This is a trail version of NetThumbnail" & vbCrLf & "(expiration date: " & iDays.ToString & " days)"
                        frm.ShowDialog()
                    End If
                Else
                    ' Invalid key, show the trial about box
                    frm = New frmAbout
                    frm.LabMessage.Text = "This is a trial version of NetThumbnail"
                    frm.ShowDialog()
                End If
            End If
            ' Reached only when no exception occurred, so a failure lets the next call try again.
            m_LicenseChecked = True
        Finally
            ' The registry handle is released even when a dialog or validation throws.
            If regKey IsNot Nothing Then
                regKey.Close()
                regKey = Nothing
            End If
            frm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Check license.
    ''' </summary>
    ''' <param name="sKey">The license key.</param>
    ''' <param name="IsTrial">If the key is a trial key, return the type.</param>
    ''' <param name="IsExpired">If the key is a trial key, check if it is expired.</param>
    ''' <param name="iExpirationDays">If the key is a trial key, return the number of days before the expiration.</param>
    ''' <returns>True if the key is valid, else false.</returns>
    Private Shared Function LicenseCheckInternal(ByVal sKey As String, ByRef IsTrial As TrialModeEnum, ByRef IsExpired As Boolean, ByRef iExpirationDays As Integer) As Boolean
        ' Trial lengths in days, counted from the issue date encoded in the key.
        Const DaysForTrial15 As Integer = 15
        Const DaysForTrial30 As Integer = 30
        Const DaysForTrial60 As Integer = 60
        Const DaysForTrial90 As Integer = 90
        Const DaysForTrialYear As Integer = 366

        Dim Trial As TrialModeEnum = TrialModeEnum.NoTrial
        Dim Day As Integer = 0
        Dim Month As Integer = 0
        Dim Year As Integer = 0
        Dim ExpDate As Date
        Dim IsRightKey As Boolean = False
        Dim IsTrialKey As Boolean = False
        Dim IsExpiredKey As Boolean = False

        ' Outputs are reset first so that every early False return leaves them at NoTrial, not
        ' expired and 0.
        IsTrial = TrialModeEnum.NoTrial
        IsExpired = False
        iExpirationDays = 0

        ' The check character must equal CodeTable at GetCheckSum of the first 24 characters,
        ' which is always a digit character.
        If sKey.Length <> SerialKeyLen Then Return False

        ' Check license key
        If sKey.Substring(PosStrCheck, 1) <> CodeTable.Substring(GetCheckSum(sKey.Substring(0, sKey.Length - 1)), 1) Then Return False
        ' The trial character must be one of the first six table characters, giving modes 0 to 5.
        ' Any other character rejects the key.
        Select Case sKey.Substring(PosStrTrial, 1)
            Case CodeTable.Substring(0, 1)
                Trial = TrialModeEnum.NoTrial
            Case CodeTable.Substring(1, 1)
                Trial = TrialModeEnum.Trial15
            Case CodeTable.Substring(2, 1)
                Trial = TrialModeEnum.Trial30
            Case CodeTable.Substring(3, 1)
                Trial = TrialModeEnum.Trial60
            Case CodeTable.Substring(4, 1)
                Trial = TrialModeEnum.Trial90
            Case CodeTable.Substring(5, 1)
                Trial = TrialModeEnum.TrialYear
            Case Else
                Return False
        End Select
        ' IndexOf returns -1 for a character not in the table, which gives 0 and fails the range
        ' test below. A table index of 31 or more gives a day above 31 and is rejected as well.
        Day = CodeTable.IndexOf(sKey.Substring(PosStrDay, 1)) + 1
        Month = CodeTable.IndexOf(sKey.Substring(PosStrMonth, 1)) + 1
        ' The two indices are joined as text and offset by 2000. Indices 1 and 2 give "12", so the
        ' year is 2012. An index above 9 produces three digits.
        Year = StringToYear(CodeTable.IndexOf(sKey.Substring(PosStrYear1, 1)) & CodeTable.IndexOf(sKey.Substring(PosStrYear2, 1)))
        If (Day < 1) Or (Day > 31) Then Return False
        If (Month < 1) Or (Month > 12) Then Return False
        ' DateSerial rolls over invalid combinations, so day 31 of a 30-day month becomes the
        ' first day of the next month instead of failing.
        ExpDate = DateSerial(Year, Month, Day)
        Select Case Trial
            Case TrialModeEnum.Trial15
                ' Elapsed days since the issue date. For example, 10 elapsed days on a 30-day
                ' trial leaves 20 days, and 31 elapsed days marks the key expired with
                ' iExpirationDays left at 31.
                iExpirationDays = DateDiff(DateInterval.Day, ExpDate, Now)
                If iExpirationDays > DaysForTrial15 Then
                    IsExpiredKey = True
                Else
                    iExpirationDays = DaysForTrial15 - iExpirationDays
                End If
            Case TrialModeEnum.Trial30
                iExpirationDays = DateDiff(DateInterval.Day, ExpDate, Now)
                If iExpirationDays > DaysForTrial30 Then
                    IsExpiredKey = True
                Else
                    iExpirationDays = DaysForTrial30 - iExpirationDays
                End If
            Case TrialModeEnum.Trial60
                iExpirationDays = DateDiff(DateInterval.Day, ExpDate, Now)
                If iExpirationDays > DaysForTrial60 Then
                    IsExpiredKey = True
                Else
                    iExpirationDays = DaysForTrial60 - iExpirationDays
                End If
            Case TrialModeEnum.Trial90
                iExpirationDays = DateDiff(DateInterval.Day, ExpDate, Now)
                If iExpirationDays > DaysForTrial90 Then
                    IsExpiredKey = True
                Else
                    iExpirationDays = DaysForTrial90 - iExpirationDays
                End If
            Case TrialModeEnum.TrialYear
                iExpirationDays = DateDiff(DateInterval.Day, ExpDate, Now)
                If iExpirationDays > (DaysForTrialYear) Then
                    IsExpiredKey = True
                Else
                    iExpirationDays = DaysForTrialYear - iExpirationDays
                End If
            ' Non-trial keys never expire and report -1 days.
            Case Else
                iExpirationDays = -1
                IsExpiredKey = False
        End Select

        ' The date and trial fields are only trusted if the rest of the key matches a base key
        ' regenerated from the current name and user. A key is therefore bound to its holder.
        If GetBaseKey(Trial) = GetCleanKey(sKey) Then
            IsTrial = Trial
            IsExpired = IsExpiredKey
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Assigning these before LicenseCheck skips the registry. Assigning after the first check has
    ''' no effect on it.
    ''' </summary>
    Public Shared Property LicenseKey() As String
        Get
            Return m_LicenseKey
        End Get
        Set(ByVal Value As String)
            m_LicenseKey = Value
        End Set
    End Property

    Public Shared Property LicenseName() As String
        Get
            Return m_LicenseName
        End Get
        Set(ByVal Value As String)
            m_LicenseName = Value
        End Set
    End Property

    Public Shared Property LicenseUser() As String
        Get
            Return m_LicenseUser
        End Get
        Set(ByVal Value As String)
            m_LicenseUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Val parses the leading digits, so "07" gives 7 and the result is 2007.
    ''' </summary>
    Private Shared Function StringToYear(ByVal sYear As String) As Integer
        Return CType(Val(sYear) + 2000, Integer)
    End Function

    ''' <summary>
    ''' Keeps the last two digits, zero-padded, so 2005 becomes "05".
    ''' </summary>
    Private Shared Function YearToString(ByVal nYear As Integer) As String
        Dim s As String = (nYear Mod 100).ToString
        If s.Length = 1 Then s = "0" & s
        Return s
    End Function

    ''' <summary>
    ''' Weighted mod-10 check digit. Walking from the last character backwards, the weights
    ''' alternate 3, 1, 3 and so on. For "AB": 66*3 + 65*1 = 263, remainder 3, result 7. The result
    ''' is always in the range 0 to 9.
    ''' </summary>
    Private Shared Function GetCheckSum(ByVal sKey As String) As Integer
        Const nDiv As Integer = 10
        Dim nRest As Integer = 0
        Dim i As Integer = 0
        Dim lWorkVar As Integer = 0
        Dim lStrLen As Integer = 0
        Dim lCheck As Integer = 0


        lCheck = 0
        i = 0
        lStrLen = 0
        lWorkVar = 0
        lCheck = 3
        lWorkVar = 0
        lStrLen = sKey.Length
        i = lStrLen
        While i >= 1
            lWorkVar = lWorkVar + (Asc(sKey.Substring(i - 1, 1)) * lCheck)
            ' 4 - 3 = 1 and 4 - 1 = 3 toggle the weight.
            lCheck = (4 - lCheck)
            i = i - 1
        End While
        nRest = (lWorkVar Mod nDiv)
        ' A zero remainder maps to 0 rather than 10, keeping the result a single table index.
        If nRest = 0 Then Return 0
        Return nDiv - nRest
    End Function

#Region " Fake features"

    Private Enum TrialModeEnum
        NoTrial = 0
        Trial15 = 1
        Trial30 = 2
        Trial60 = 3
        Trial90 = 4
        TrialYear = 5
    End Enum

    ''' <summary>
    ''' Derives the 19-character core of a key from an MD5 hash. Non-trial keys hash the name and
    ''' user; trial keys hash the name with a fixed marker, so they do not depend on the user.
    ''' </summary>
    Private Shared Function GetBaseKey(ByVal Trial As TrialModeEnum) As String
        Const sMsg As String = "<LICENSE_SALT>"
        Const sProductId As String = "<PRODUCT_ID>"
        Const sVendorId As String = "<VENDOR_ID>"
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim oEncoder As New System.Text.UnicodeEncoding
        Dim byData As Byte() = New Byte() {}
        Dim s As String = ""
        Dim i As Integer = 0

        Try
            Dim result As String = ""

            If sProductId.Length = 0 Then Throw New Exception("Product id is empty")
            If sVendorId.Length = 0 Then Throw New Exception("Vendor id is empty")
            If m_LicenseName.Length = 0 Then Throw New Exception("License name is empty")
            If m_LicenseUser.Length = 0 Then Throw New Exception("License user name is empty")

            If Trial = TrialModeEnum.NoTrial Then
                s = sMsg & m_LicenseName & m_LicenseUser
            Else
                s = sMsg & m_LicenseName & "TrialMode"
            End If
            ' UnicodeEncoding yields UTF-16 bytes, so the same text must be encoded the same way
            ' on both generation and validation for the hashes to match.
            byData = oEncoder.GetBytes(s)
            byData = md5.ComputeHash(byData)
            s = System.Convert.ToBase64String(byData)
            s = s.ToUpper
            ' MD5 gives 16 bytes, and the Base64 form, 24 characters, is cut to BaseKeyLen after
            ' upper-casing.
            If s.Length > BaseKeyLen Then
                s = s.Substring(0, BaseKeyLen)
            ElseIf s.Length < BaseKeyLen Then
                byData = New Byte(BaseKeyLen - s.Length - 1) {}
                For i = byData.GetLowerBound(0) To byData.GetUpperBound(0)
                    byData(i) = Asc("X")
                Next
                s &= System.Text.Encoding.ASCII.GetString(byData)
            End If
            ' Base64 characters outside the table, such as '+', '/' and '=', become '0', so every
            ' base-key character is a valid table character.
            For i = 1 To s.Length
                If CodeTable.Contains(s.Substring(i - 1, 1)) = False Then Mid(s, i, 1) = "0"
            Next
            result = s
            Return result
        Finally
            If Not oEncoder Is Nothing Then oEncoder = Nothing
            If Not md5 Is Nothing Then md5 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the six inserted characters by position, which reverses the inserts in
    ''' GetLicenseKey. A 25-character key yields the 19-character base key; other lengths are
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function GetCleanKey(ByVal sKey As String) As String
        Dim sOut As String = ""
        Dim i As Integer = 0

        If (sKey.Length = SerialKeyLen) Then
            For i = 0 To sKey.Length - 1
                If Not ((i = PosStrTrial Or i = PosStrDay Or i = PosStrMonth Or i = PosStrYear1 Or i = PosStrYear2 Or i = PosStrCheck)) Then sOut &= sKey.Substring(i, 1)
            Next
        Else
            sOut = sKey
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a key in the layout LicenseCheckInternal decodes, stamped with today's date as the
    ''' issue date, for the current name and user.
    ''' </summary>
    Private Shared Function GetLicenseKey(ByVal Trial As TrialModeEnum) As String
        Dim sKey As String = ""
        Dim sYear As String = ""

        sKey = GetBaseKey(Trial)
        Select Case Trial
            Case TrialModeEnum.NoTrial
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(0, 1))
            Case TrialModeEnum.Trial15
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(1, 1))
            Case TrialModeEnum.Trial30
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(2, 1))
            Case TrialModeEnum.Trial60
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(3, 1))
            Case TrialModeEnum.Trial90
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(4, 1))
            Case TrialModeEnum.TrialYear
                sKey = sKey.Insert(PosStrTrial, CodeTable.Substring(5, 1))
        End Select
        ' Day 1 to 31 is stored as index 0 to 30, which the validator turns back with +1.
        sKey = sKey.Insert(PosStrDay, CodeTable.Substring((Now.Day - 1), 1))
        sKey = sKey.Insert(PosStrMonth, CodeTable.Substring((Now.Month - 1), 1))
        sYear = YearToString(Now.Year)
        ' Each year digit is stored as the table character of the same index. "07" becomes '0' and
        ' '7', which decode back to 7.
        sKey = sKey.Insert(PosStrYear1, CodeTable.Substring(CInt(Val(sYear.Substring(0, 1))), 1))
        sKey = sKey.Insert(PosStrYear2, CodeTable.Substring(CInt(Val(sYear.Substring(1, 1))), 1))
        ' The checksum covers the 24 characters already built, matching the validator, which
        ' hashes everything except the last character.
        sKey = sKey.Insert(PosStrCheck, CodeTable.Substring(GetCheckSum(sKey), 1))

        Return sKey
    End Function

#End Region

End Class
