#Region " Imports "

Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports Resources2

#End Region ' Imports

''' <summary>
''' Holds the licence state shared by the whole process and builds and checks 25-character serial
''' keys derived from a licence name, a user and an issue date.
''' </summary>
Public NotInheritable Class License

#Region " Members "

 ''' <summary>
 ''' Each value's ordinal (0 to 5) selects the character of resource string 953 that is written at
 ''' PosStrTrial, and the decoder maps that character back.
 ''' </summary>
 Private Enum TrialModeEnum
  NoTrial = 0
  Trial15 = 1
  Trial30 = 2
  Trial60 = 3
  Trial90 = 4
  TrialYear = 5
 End Enum

 ''' <summary>
 ''' A serial key is the 19-character base key plus six inserted characters (trial, day, month, two
 ''' year digits, check), giving 25.
 ''' </summary>
 Private Const BaseKeyLen As Integer = 19
 Private Const SerialKeyLen As Integer = 25

 ''' <summary>
 ''' Zero-based positions in the finished 25-character key; PosStrMonth's value 10 is also reused as
 ''' the checksum modulus.
 ''' </summary>
 Private Const PosStrTrial As Integer = 2
 Private Const PosStrDay As Integer = 6
 Private Const PosStrMonth As Integer = 10
 Private Const PosStrYear1 As Integer = 14
 Private Const PosStrYear2 As Integer = 18
 Private Const PosStrCheck As Integer = 24

 ''' <summary>
 ''' Shared state for the process; the three strings may be set through the properties before
 ''' LicenseCheck runs, otherwise they are read from the registry.
 ''' </summary>
 Private Shared m_LicenseChecked As Boolean = False
 Private Shared m_LicenseName As String = ""
 Private Shared m_LicenseUser As String = ""
 Private Shared m_LicenseKey As String = ""

#End Region ' Members

#Region " Constructor "

 ''' <summary>
 ''' Private so the class cannot be instantiated; every member is Shared.
 ''' </summary>
 Private Sub New()
 End Sub

#End Region ' Constructor

#Region " Properties "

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

 Public Shared Property LicenseKey() As String
  Get
   Return m_LicenseKey
  End Get
  Set(ByVal Value As String)
   m_LicenseKey = Value
  End Set
 End Property

#End Region ' Properties

#Region " Methods "

 ''' <summary>
 ''' Throws if either resource string or the name or user is empty; the Finally block only drops
 ''' references, so exceptions reach the caller.
 ''' </summary>
 Private Shared Function GetBaseKey(ByVal Trial As TrialModeEnum) As String

  Dim bHash() As Byte
  Dim uniEncoding As UnicodeEncoding
  Dim md5HashProvider As MD5CryptoServiceProvider
  Dim sHashSource As String = ""
  Dim iPos As Integer = 0

  md5HashProvider = New MD5CryptoServiceProvider()
  uniEncoding = New UnicodeEncoding()
  bHash = New Byte() {}

  Try
   GetBaseKey = ""
   If ResourceStrings.GetString(629).Length = 0 Then Throw New Exception(ResourceStrings.GetString(662))
   If ResourceStrings.GetString(703).Length = 0 Then Throw New Exception(ResourceStrings.GetString(748))
   If m_LicenseName.Length = 0 Then Throw New Exception(ResourceStrings.GetString(789))
   If m_LicenseUser.Length = 0 Then Throw New Exception(ResourceStrings.GetString(830))

   ' A full licence hashes name plus user, while trial keys hash name plus resource string 942, so
   ' a trial key does not depend on the user.
   If Trial = TrialModeEnum.NoTrial Then
    sHashSource = ResourceStrings.GetString(865) & m_LicenseName & m_LicenseUser
   Else
    sHashSource = ResourceStrings.GetString(865) & m_LicenseName & ResourceStrings.GetString(942)
   End If
   bHash = uniEncoding.GetBytes(sHashSource)
   ' MD5 gives 16 bytes, which Base64 turns into 24 characters, and only the first 19 are kept.
   bHash = md5HashProvider.ComputeHash(bHash)
   sHashSource = Convert.ToBase64String(bHash)
   sHashSource = sHashSource.ToUpper()

   If sHashSource.Length > BaseKeyLen Then
    sHashSource = sHashSource.Substring(0, BaseKeyLen)
   ElseIf sHashSource.Length < BaseKeyLen Then
    ReDim bHash(0 To BaseKeyLen - sHashSource.Length - 1)
    For iPos = bHash.GetLowerBound(0) To bHash.GetUpperBound(0)
     bHash(iPos) = Asc("X")
    Next
    sHashSource = sHashSource & System.Text.Encoding.ASCII.GetString(bHash)
   End If

   ' Each character also present in string 953 is overwritten in place with string 1024; a Mid$
   ' length of 1 keeps the key at 19 characters.
   For iPos = 1 To sHashSource.Length
    If ResourceStrings.GetString(953).Contains(sHashSource.Substring(iPos - 1, 1)) Then
     Mid$(sHashSource, iPos, 1) = ResourceStrings.GetString(1024)
    End If
   Next

   GetBaseKey = sHashSource

  Finally

   If uniEncoding IsNot Nothing Then uniEncoding = Nothing
   If md5HashProvider IsNot Nothing Then md5HashProvider = Nothing

  End Try

 End Function

 ''' <summary>
 ''' Weights characters 3, 1, 3, 1… from the rightmost one, then returns the amount needed to reach
 ''' a multiple of 10, always 0 to 9. Example: "AB" gives 66*3 + 65*1 = 263, 263 Mod 10 = 3, result
 ''' 7.
 ''' </summary>
 Private Overloads Shared Function GetCheckSum(ByVal sKey As String) As Integer

  Dim iTotalKeyLen As Integer = 0
  Dim iFac As Integer = 0
  Dim iPos As Integer = 0
  Dim iTotal As Integer = 0

  iFac = 3 : iTotal = 0
  iTotalKeyLen = sKey.Length : iPos = iTotalKeyLen
  While iPos >= 1
   iTotal += Asc(sKey.Substring(iPos - 1, 1)) * iFac
   ' Toggles the factor between 3 and 1.
   iFac = 4 - iFac
   iPos -= 1
  End While

  GetCheckSum = iTotal Mod PosStrMonth
  If GetCheckSum = 0 Then Return 0
  Return PosStrMonth - GetCheckSum

 End Function

 ''' <summary>
 ''' Removes the six inserted characters from a 25-character key so it can be compared with
 ''' GetBaseKey; keys of any other length come back unchanged and will not match.
 ''' </summary>
 Private Overloads Shared Function GetCleanKey(ByVal sKey As String) As String

  GetCleanKey = ""
  If sKey.Length = SerialKeyLen Then
   Dim i As Integer = 0
   For i = 0 To sKey.Length - 1
    If Not (i = PosStrTrial Or i = PosStrDay Or i = PosStrMonth Or i = PosStrYear1 Or i = PosStrYear2 Or i = PosStrCheck) Then
     GetCleanKey &= sKey.Substring(i, 1)
    End If
   Next
  Else
   GetCleanKey = sKey
  End If

 End Function

 ''' <summary>
 ''' Each Insert counts positions on the already lengthened string, so the inserts must stay in
 ''' ascending position order for every field to land on its constant.
 ''' </summary>
 Private Overloads Shared Function GetLicenseKey(ByVal Trial As TrialModeEnum) As String

  GetLicenseKey = ""
  Dim sBaseKey As String = ""
  Dim sYear As String = ""
  sBaseKey = GetBaseKey(Trial)

  Select Case Trial
   Case TrialModeEnum.NoTrial
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(0, 1))
   Case TrialModeEnum.Trial15
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(1, 1))
   Case TrialModeEnum.Trial30
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(2, 1))
   Case TrialModeEnum.Trial60
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(3, 1))
   Case TrialModeEnum.Trial90
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(4, 1))
   Case TrialModeEnum.TrialYear
    sBaseKey = sBaseKey.Insert(PosStrTrial, ResourceStrings.GetString(953).Substring(5, 1))
  End Select
  ' Day (0 to 30) and month (0 to 11) index string 953 directly, so that string needs at least 31
  ' characters.
  sBaseKey = sBaseKey.Insert(PosStrDay, ResourceStrings.GetString(953).Substring(Now.Day - 1, 1))
  sBaseKey = sBaseKey.Insert(PosStrMonth, ResourceStrings.GetString(953).Substring(Now.Month - 1, 1))
  sYear = YearToString(Now.Year)
  ' Each of the two year digits (0 to 9) is parsed with Val and used as an index.
  sBaseKey = sBaseKey.Insert(PosStrYear1, ResourceStrings.GetString(953).Substring(CInt(Val(sYear.Substring(0, 1))), 1))
  sBaseKey = sBaseKey.Insert(PosStrYear2, ResourceStrings.GetString(953).Substring(CInt(Val(sYear.Substring(1, 1))), 1))
  ' The checksum is taken over the 24 characters already built and appended as the last character.
  sBaseKey = sBaseKey.Insert(PosStrCheck, ResourceStrings.GetString(953).Substring(GetCheckSum(sBaseKey), 1))
  Return sBaseKey

 End Function

 ''' <summary>
 ''' Returns True when the checksum, the trial character, the date and the base key all match, even
 ''' if the trial has expired; expiry is reported through IsExpired, and the ByRef values are only
 ''' meaningful on True.
 ''' </summary>
 Private Overloads Shared Function LicenseCheckInternal(ByVal sKey As String, _
                                                        ByRef IsTrial As TrialModeEnum, _
                                                        ByRef IsExpired As Boolean, _
                                                        ByRef iExpirationDays As Integer) As Boolean

  Dim dProdDate As Date = Nothing
  Dim bRetVal As Boolean = False
  Dim iProdPosDay As Integer = 0
  Dim iProdPosMonth As Integer = 0
  Dim iProdPosYear As Integer = 0
  Dim eTrialMode As TrialModeEnum = TrialModeEnum.NoTrial
  Dim iProdYear As Integer = 0

  LicenseCheckInternal = False
  IsTrial = TrialModeEnum.NoTrial
  IsExpired = False
  iExpirationDays = 0
  bRetVal = False

  If sKey.Length = SerialKeyLen Then

   ' Same checksum as in GetLicenseKey, computed over everything but the last character.
   If sKey.Substring(PosStrCheck, 1) = ResourceStrings.GetString(953).Substring(GetCheckSum(sKey.Substring(0, sKey.Length - 1)), 1) Then

    Select Case sKey.Substring(PosStrTrial, 1)

     Case ResourceStrings.GetString(953).Substring(0, 1) : eTrialMode = TrialModeEnum.NoTrial
     Case ResourceStrings.GetString(953).Substring(1, 1) : eTrialMode = TrialModeEnum.Trial15
     Case ResourceStrings.GetString(953).Substring(2, 1) : eTrialMode = TrialModeEnum.Trial30
     Case ResourceStrings.GetString(953).Substring(3, 1) : eTrialMode = TrialModeEnum.Trial60
     Case ResourceStrings.GetString(953).Substring(4, 1) : eTrialMode = TrialModeEnum.Trial90
     Case ResourceStrings.GetString(953).Substring(5, 1) : eTrialMode = TrialModeEnum.TrialYear
     Case Else : Return False

    End Select

    ' A character missing from string 953 gives IndexOf -1, so the position becomes 0 and the
    ' range check below rejects the key.
    iProdPosDay = ResourceStrings.GetString(953).IndexOf(sKey.Substring(PosStrDay, 1)) + 1
    iProdPosMonth = ResourceStrings.GetString(953).IndexOf(sKey.Substring(PosStrMonth, 1)) + 1
    ' The two digit indexes are joined as text and offset by 2000; indexes 2 and 5 give "25", so
    ' the year is 2025.
    iProdYear = StringToYear(ResourceStrings.GetString(953).IndexOf(sKey.Substring(PosStrYear1, 1)) & _
                             ResourceStrings.GetString(953).IndexOf(sKey.Substring(PosStrYear2, 1)))

    If iProdPosDay >= 1 And iProdPosDay <= 31 Then
     If iProdPosMonth >= 1 And iProdPosMonth <= 12 Then
      ' DateSerial rolls an out-of-range day into the following month, so day 31 with a 30-day
      ' month still yields a date.
      dProdDate = DateSerial(iProdYear, iProdPosMonth, iProdPosDay)

      Select Case eTrialMode
       Case TrialModeEnum.Trial15
        ' Days elapsed since the issue date. For a 30-day trial issued 10 days ago this is 10, not
        ' over 30, so 20 days remain; when expired the value is left as the elapsed count.
        iExpirationDays = CInt(DateDiff(DateInterval.Day, dProdDate, Now))
        If iExpirationDays > 15 Then
         bRetVal = True
        Else
         iExpirationDays = 15 - iExpirationDays
        End If
       Case TrialModeEnum.Trial30
        iExpirationDays = CInt(DateDiff(DateInterval.Day, dProdDate, Now))
        If iExpirationDays > 30 Then
         bRetVal = True
        Else
         iExpirationDays = 30 - iExpirationDays
        End If
       Case TrialModeEnum.Trial60
        iExpirationDays = CInt(DateDiff(DateInterval.Day, dProdDate, Now))
        If iExpirationDays > 60 Then
         bRetVal = True
        Else
         iExpirationDays = 60 - iExpirationDays
        End If
       Case TrialModeEnum.Trial90
        iExpirationDays = CInt(DateDiff(DateInterval.Day, dProdDate, Now))
        If iExpirationDays > 90 Then
         bRetVal = True
        Else
         iExpirationDays = 90 - iExpirationDays
        End If
       Case TrialModeEnum.TrialYear
        iExpirationDays = CInt(DateDiff(DateInterval.Day, dProdDate, Now))
        If iExpirationDays > 366 Then
         bRetVal = True
        Else
         iExpirationDays = 366 - iExpirationDays
        End If
       ' A full licence never expires and reports -1 days.
       Case Else
        iExpirationDays = -1
        bRetVal = False
      End Select

      ' The trial mode decoded from the key decides which hash source is rebuilt, so a changed
      ' trial character fails here.
      If GetBaseKey(eTrialMode) = GetCleanKey(sKey) Then
       IsTrial = eTrialMode
       IsExpired = bRetVal
       Return True
      Else
       Return False
      End If

     End If
    End If
   End If
  End If

  LicenseCheckInternal = False

 End Function

 ''' <summary>
 ''' Val of the concatenated digit text plus 2000.
 ''' </summary>
 Private Shared Function StringToYear(ByVal sYear As String) As Integer
  StringToYear = CInt(Val(sYear) + 2000)
 End Function

 Private Shared Function YearToString(ByVal nYear As Integer) As String
  ' Keeps the last two digits; a single digit is prefixed with resource string 1027 so
  ' GetLicenseKey can always read two characters.
  YearToString = (nYear Mod 100).ToString()
  If YearToString.Length = 1 Then YearToString = ResourceStrings.GetString(1027) & YearToString
 End Function

#End Region ' Methods

#Region " Overrides "

 ''' <summary>
 ''' Runs its check once per process. The flag is set only when no exception escapes, so a failed
 ''' attempt runs again on the next call.
 ''' </summary>
 Friend Shared Sub LicenseCheck()

  Dim regKey As RegistryKey = Nothing
  Dim frmAbout As frmAbout = Nothing
  Dim eTrialMode As TrialModeEnum = TrialModeEnum.NoTrial
  Dim bIsExpired As Boolean = False
  Dim iExpirationDay As Integer = 0
  Dim sExpirationDay As String = ""

  Try

   If m_LicenseChecked Then Exit Sub

   ' The registry is consulted only when all three values are still empty, so setting any property
   ' first bypasses it.
   If m_LicenseName.Length = 0 And m_LicenseUser.Length = 0 And m_LicenseKey.Length = 0 Then
    regKey = Registry.CurrentUser.OpenSubKey(ResourceStrings.GetString(1030), False)
    If Not regKey Is Nothing Then
     m_LicenseName = regKey.GetValue(ResourceStrings.GetString(1093), "").ToString()
     m_LicenseUser = regKey.GetValue(ResourceStrings.GetString(1116), "").ToString()
     m_LicenseKey = regKey.GetValue(ResourceStrings.GetString(1139), "").ToString()
    End If
   End If

   ' A missing name, user or key shows the same message as an invalid key.
   If m_LicenseName.Length = 0 Or m_LicenseUser.Length = 0 Or m_LicenseKey.Length = 0 Then

    'Invalid parameters.
    frmAbout = New frmAbout
    frmAbout.LabMessage.Text = ResourceStrings.GetString(1160)
    frmAbout.ShowDialog()

   Else

    If LicenseCheckInternal(m_LicenseKey, eTrialMode, bIsExpired, iExpirationDay) Then
     If bIsExpired Then

      'Trial expired
      frmAbout = New frmAbout
      frmAbout.LabMessage.Text = ResourceStrings.GetString(1219)
      frmAbout.ShowDialog()

     ElseIf eTrialMode = TrialModeEnum.TrialYear Then

     ElseIf eTrialMode <> TrialModeEnum.NoTrial Then

      'Trial mode
      frmAbout = New frmAbout
      frmAbout.LabMessage.Text = ResourceStrings.GetString(1262) & iExpirationDay.ToString & ResourceStrings.GetString(1319)
      frmAbout.ShowDialog()

     End If
    Else

     'Invalid licence key
     frmAbout = New frmAbout
     frmAbout.LabMessage.Text = ResourceStrings.GetString(1160)
     frmAbout.ShowDialog()

    End If

   End If

   ' Reached after any of the dialogs as well, so later calls return at once whatever the outcome
   ' was.
   m_LicenseChecked = True

  Finally
   ' Closes the registry key even when reading a value throws.
   If regKey IsNot Nothing Then regKey.Close() : regKey = Nothing
   If frmAbout IsNot Nothing Then frmAbout = Nothing
  End Try

 End Sub

#End Region ' Overrides

End Class
