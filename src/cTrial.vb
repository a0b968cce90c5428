#Region "Imports"

Imports System.IO
Imports System.Text
Imports System
Imports System.Reflection
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Deployment.Application
Imports System.Security.Principal
Imports Microsoft.Office.Interop
Imports System.Resources
Imports AddinExpress.XL
Imports AddinExpress.MSO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

#End Region 'Imports

''' <summary>
''' Holds two separate gating schemes: a date-based trial kept in a scrambled text file (Filename,
''' MaxDays, DaysUsed, HasEnded), and a license record encrypted with a key built from this
''' machine's processor and baseboard IDs, checked and updated through LicenseManager and, for a
''' newly entered key, against a remote license service. License outcomes are passed as integer
''' codes rather than exceptions. Every license-key routine catches its own exceptions, shows a
''' message box and returns a neutral value such as "", Nothing, False, -1 or -748.
''' </summary>
Public Class cTrial
#Region "Internal Data"
    ''' <summary>
    ''' Days counted into the trial. Only CheckDate sets it, and it is forced to MaxDays whenever
    ''' the trial is judged ended.
    ''' </summary>
    Dim m_DaysUsed As Integer = 0
    ''' <summary>
    ''' Trial length in days, 30 unless changed. The Filename setter and CheckDate both read it, so
    ''' it must be set before Filename to take effect.
    ''' </summary>
    Dim m_MaxDays As Integer = 30
    ''' <summary>
    ''' Set by CheckDate. Once True it also causes the trial file to be rewritten with a nonzero
    ''' flag, so later checks stay ended.
    ''' </summary>
    Dim m_Ended As Boolean = False
    ''' <summary>
    ''' Path of the trial file. Nothing is read or written until the Filename setter runs.
    ''' </summary>
    Dim m_Filename As String = Nothing

#End Region 'Internal Data

#Region "Propertyies"

    ''' <summary>
    ''' Holds a meaningful value only after Filename has been assigned, since CheckDate is what
    ''' fills it.
    ''' </summary>
    Public ReadOnly Property DaysUsed As Integer
        Get
            Return m_DaysUsed
        End Get
    End Property

    ''' <summary>
    ''' Uses the current MaxDays against the stored day count, so changing MaxDays after Filename
    ''' shifts the result without rechecking the file. Example: MaxDays 30 with 1 day used gives 29;
    ''' once the trial has ended, DaysUsed equals MaxDays and this gives 0.
    ''' </summary>
    Public ReadOnly Property DaysLeft As Integer
        Get
            Return MaxDays - m_DaysUsed
        End Get
    End Property

    ''' <summary>
    ''' Assigning a path is what starts the trial check: it seeds the file on first use and then
    ''' evaluates it against today's date.
    ''' </summary>
    Public Property Filename As String
        Get
            Return m_Filename
        End Get

        Set(ByVal Value As String)

            m_Filename = Value
            ' A missing file counts as the first run: a new file is written with flag 0 and an end
            ' date MaxDays days from today.
            If Not System.IO.File.Exists(Filename) Then
                If Not UpdateFile(Now.Date.AddDays(MaxDays), 0) Then
                    ' Raised only when the seed file could not be written; the date check below is
                    ' then skipped.
                    Throw (New IO.FileNotFoundException())
                End If
            End If

            ' Runs on every assignment, including right after seeding, so a freshly seeded file
            ' yields DaysUsed 1.
            CheckDate(Now.Date)
        End Set

    End Property

    ''' <summary>
    ''' Valid only after Filename was assigned.
    ''' </summary>
    Public ReadOnly Property HasEnded As Boolean
        Get
            Return m_Ended
        End Get

    End Property

    ''' <summary>
    ''' Setting this does not recheck the file, so assign it before Filename.
    ''' </summary>
    Public Property MaxDays As Integer
        Get
            Return m_MaxDays
        End Get

        Set(ByVal Value As Integer)
            m_MaxDays = Value
        End Set
    End Property

#End Region 'Propertyies

#Region "Private helper functions"

    ''' <summary>
    ''' Reads the trial file, unscrambles it with XorString and derives DaysUsed and HasEnded for
    ''' the given date. The file text is one flag digit followed by the end date. Any read or parse
    ''' error counts as ended, and an ended trial is persisted by rewriting the file with flag 1.
    ''' </summary>
    Private Sub CheckDate(ByVal Date1 As Date)
        Dim sr As StreamReader = Nothing
        Dim dtDate As Date = Nothing
        Dim Flag As Integer = 0
        Dim Data As String = Nothing

        Try
            ' The whole file is read and closed before any evaluation, so the file is free again
            ' for the rewrite at the end of this method.
            sr = New StreamReader(Filename)
            ' XorString applies the same mask sequence on every call, so applying it to the
            ' scrambled text restores exactly what UpdateFile wrote.
            Data = XorString(sr.ReadToEnd())
            sr.Close()

            ' The first character is the flag. A non-digit throws and lands in the Catch, which
            ' ends the trial.
            Flag = Integer.Parse(Data(0))
            ' The remainder is turned into a Date by Visual Basic's implicit string conversion
            ' under the current culture, so it has to match the form UpdateFile produced under the
            ' same culture settings.
            dtDate = Data.Substring(1)

            ' A nonzero flag means an earlier check already ended the trial, and the stored date
            ' is not evaluated further.
            If Flag <> 0 Then
                m_DaysUsed = MaxDays
                m_Ended = True
                Exit Try
            End If

            ' DateDiff counts whole days from Date1 to the end date. Example with MaxDays 30: on
            ' the seeding day the end date is 30 days ahead, so 30 - 30 + 1 = 1; on the end date
            ' itself 30 - 0 + 1 = 31.
            m_DaysUsed = MaxDays - DateDiff("d", Date1, dtDate) + 1

            ' The trial ends above MaxDays, such as 31 in the example, once the end date is
            ' reached. It also ends at zero or below, which happens when Date1 lies more than
            ' MaxDays - 1 days before the stored end date, such as a clock set back before the
            ' seeding day.
            m_Ended = (DaysUsed <= 0) Or (DaysUsed > MaxDays)

        Catch ex As Exception
            ' Any failure, including a missing, unreadable or unparsable file, is treated as an
            ' expired trial.
            m_DaysUsed = MaxDays
            m_Ended = True
        End Try

        ' Runs for every ended outcome, including the flag path and the error path.
        If HasEnded Then
            m_DaysUsed = MaxDays
            ' Stores flag 1 together with the date that was read; if parsing failed, dtDate still
            ' holds its default value. The write result is not checked.
            UpdateFile(dtDate, 1)
        End If
    End Sub

    ''' <summary>
    ''' Writes the flag digit followed by the end date, scrambled by XorString, replacing any
    ''' existing file content. Returns False instead of throwing when the file cannot be created or
    ''' written, and the Filename setter turns that into an exception.
    ''' </summary>
    Private Function UpdateFile(ByVal EndDate As Date, ByVal Flag As Integer) As Boolean
        Dim sw As StreamWriter = Nothing

        Try
            sw = New StreamWriter(Filename)
            ' Concatenation puts the single flag digit first, which is where CheckDate reads it.
            ' The date part uses the current culture's default date-to-string form.
            sw.Write(XorString(Flag & EndDate.Date))
            sw.Close()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' XORs each character code with a mask byte from Visual Basic's pseudo-random generator.
    ''' Because the generator is reset to the same seed on each call, the mask sequence is identical
    ''' every time, so applying the function twice returns the original text.
    ''' </summary>
    Private Function XorString(source As String) As String
        Dim res As New StringBuilder()

        Dim temp As Byte
        Dim txt As Char

        ' Calling Rnd with a negative argument and then Randomize with a fixed value puts the
        ' generator into a repeatable state. Without both calls, scrambling and unscrambling would
        ' use different masks.
        Rnd(-1)
        Randomize(1830)

        For Each txt In source
            ' The mask is Int(Rnd * 256) Mod 255, so it lies between 0 and 254. The XOR result is
            ' held in a Byte and turned back into a character.
            temp = Asc(txt) Xor (Int(Rnd() * 256) Mod 255)
            res.Append(Chr(temp))
        Next

        Return res.ToString()
    End Function

  ''' <summary>
  ''' Entry point for the license check. Selector 1 (startup) validates and updates the stored
  ''' license record. Selector 2 (after the user submits a key) checks the submitted key against the
  ''' stored record and the remote service through Check_KeyEntry. In either mode a missing file
  ''' makes it create an initial 14-day record for this machine. Positive results are days left and
  ''' negatives are codes from the helpers; -297, which CheckLicenseKey gives for a record still
  ''' holding the initial marker, is also passed through unchanged by selector 1.
  ''' </summary>
  Public Function LicenseManager(ByVal strPath As String, ByVal strLicKey As String, ByVal intVerifySelector As Integer) As Integer
    'inputs: strPath = the path where to read/save the license key, strLicKey = the license key (inserted by the user), intVerifySelector = info if verify in Initializaing or after Save License Key button (val: 1-Initial; 2-Save pressed)
    'output: < 0 (InvalidLicKey=-748; LicKeyTrialExpired=-852; Isolated (device): LicKeyInvalidKey=-1; LicKeyInvalidNewKey=-365; LicKeyExpired=-99), > 0 considered as offline license OK (valid), if result=0 is not possible to be returned
    Try
      ' Stays -748 only when the selector is neither 1 nor 2, since every branch inside returns
      ' directly.
      Dim retCheckLicKey As Integer = -748 'invalid -1, days left > 0
      If intVerifySelector = 1 Then   'when the add-in is started/activated
        ' GetKey returns "file@missing" when no file exists and an empty string when reading or
        ' decrypting failed, which is reported as an invalid key.
        Dim LicKey As String = GetKey(strPath)  'read the code/content from License Key File
        If LicKey <> "" Then
          ' First run on this machine: the file is created here rather than validated.
          If LicKey = "file@missing" Then    'create the license key file (intial trial time check)
            Dim currDate As DateTime
            currDate = DateTime.Today
            ' Builds an initial-layout record that starts today with 14 daily entries and has the
            ' marker text in place of a real key. The customer fields stay empty because the
            ' initial layout does not store them.
            Dim ExpLicKey As String = GetLicenseKey(currDate.Year, currDate.Month, currDate.Day, True, "Initial_File_for_the_rollingPlan", 14, "", "", "")  'get the license key string to save
            If WriteKey(strPath, ExpLicKey) Then  'create the license key file (check is made if expired and action according to the result)
              ' Returned after the initial file was created, meaning there is no usable license
              ' yet.
              Return -852   '-852 - trial period expired
            Else
              Return -748 ' - invalid lic key
            End If
          Else
            ' CheckLicenseKey also rewrites the file with every period before today marked as
            ' used.
            retCheckLicKey = CheckLicenseKey(LicKey, strPath)   'check if LicKey is valid and save the changes in the license key
            If retCheckLicKey > 0 Then  'valid for so many days (or months)
              Return retCheckLicKey
            ElseIf retCheckLicKey = -1 Then 'invalid license key
              Return -748 ' - invalid lic key
            Else  'expired license key (-99) or incorrect PC/Username   To return: if expired the correct value; if invalid -748
              ' Passes on -99 (expired), -365 (other account or hardware) and -297 (initial
              ' record). It also passes 0, which CheckLicenseKey returns when the last period was
              ' yesterday.
              Return retCheckLicKey
            End If
          End If
        Else
          Return -748 '- invalid lic key
        End If
      ElseIf intVerifySelector = 2 Then  ' after new license key submitted
        ' Surrounding whitespace would otherwise fail the exact key comparisons and the
        ' 35-character length test in LicKey2Array.
        strLicKey = strLicKey.Trim
        ' The stored record is read first to learn its layout and which key it holds before the
        ' submitted key is sent to the service.
        Dim LicKey As String = GetKey(strPath)  'read the code/content 
        If LicKey <> "" Then
          If LicKey = "file@missing" Then    'create the license key file (initial trial time check)
            Dim currDate As DateTime
            currDate = DateTime.Today
            Dim ExpLicKey As String = GetLicenseKey(currDate.Year, currDate.Month, currDate.Day, True, "Initial_File_for_the_rollingPlan", 14, "", "", "")  'get the license key string to save
            If WriteKey(strPath, ExpLicKey) Then  'create the license key file (check is made if expired and action according to the result)
              Return -852   '-852 - trial period expired
            Else
              Return -748 ' - invalid lic key
            End If
          Else
            ' Splits the stored record, not the submitted key, on "/". The trailing "/" that
            ' records are written with does not add an empty part.
            Dim TestLicKeyStructure As String() = LicKey2Array1(LicKey, "/", True)   'check if the structure of the LicKey is valid (at least 4 parts, delimeters "/")
            If TestLicKeyStructure IsNot Nothing Then
              ' UBound 8 is the 9-part layout: a three-part header, SID, processor IDs, baseboard
              ' serials, period count, key and periods. UBound 11 is the 12-part layout, which
              ' adds customer name, email and purchase ID before the key.
              If UBound(TestLicKeyStructure) = 8 Or UBound(TestLicKeyStructure) = 11 Then  ' is a valid key structure
                ' The split record is passed on so Check_KeyEntry can compare the submitted key
                ' with the stored one and refresh the stored periods.
                Dim retcheckKeyEntry As Integer = Check_KeyEntry(strLicKey, strPath, TestLicKeyStructure)  ' check if the license key is valid
                Return retcheckKeyEntry
              Else  'if not - return value for an invalid key
                Return -1
              End If
            Else  ' if not - return value for an invalid key
              Return -1
            End If
          End If
        Else
          Return -748 '- invalid lic key
        End If
      End If
      Return retCheckLicKey
    Catch ex As Exception
      ' Any unexpected exception is shown to the user and mapped to the invalid-key code.
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -748
    End Try
  End Function
  ''' <summary>
  ''' Validates a submitted key with the remote service and decides whether to refresh the stored
  ''' record or activate the key. A key with exactly five dashes takes the trial branch and anything
  ''' else the one-year branch. Each branch asks the service for the license state and acts on
  ''' "valid" or "inactive", rejecting every other state with a message and -748. Refreshing goes
  ''' through CheckLicenseKeyArray and activation through ActivateLicKeyAndUpdateLicFile.
  ''' </summary>
  Private Function Check_KeyEntry(ByVal strLicKey As String, ByVal strPath As String, ByRef strLicKeyArray As String()) As Integer
    'returned values: -1 => not valid lic key, 0 => isolated computer device, > 0 considered as OK - number of days left, rare cases of negative value because of outdated system date (>= -99)
    Try
      Dim intRetTestLicKey As Integer = -748
      Dim intRetCheckLicKey As Integer 'to keep the return values of CheckLicenseKey and ActivateLicense Functions
      ' LicKey2Array counts delimiter occurrences in a 35-character key, so 5 here means five
      ' dashes. A key of any other length gives -1 and is sent to the one-year branch.
      Dim intLngOfKey As Integer = LicKey2Array(strLicKey, "-") 'check the LicKey structure and the number of its parts
      Dim dialogTitle As String = ""
      If intLngOfKey = 5 Then    '15 days period trial license key
        dialogTitle = "Trial License Key Activation"
        Dim licExpEDD As New EDD_Licence()
        If licExpEDD Is Nothing Then
          Return -748
        Else
          ' The reply is read as an array of "name;Value:value" strings by GetLicElementValue. A
          ' Nothing reply is reported as an unexpected error below.
          Dim chLicResponseReceived() As String = licExpEDD.EDDLicense("CheckLicense", "https://vendor.example?edd_action=check_license&item_name=", "rollingPlan 1.0 - 15 Days Trial Key", "&license=" & strLicKey)
          If chLicResponseReceived IsNot Nothing Then
            ' An empty string comes back when the reply has fewer than two entries or no "license"
            ' entry, and that ends in the Case Else branch.
            Dim chLicResponse As String = GetLicElementValue(chLicResponseReceived, "license")
            Select Case chLicResponse
              Case "expired"  ' "expired"
                MsgBox("Your License Key is either invalid, or has expired! Please, contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case "valid"
                ' UBound - 1 is the stored key field in both layouts (index 7 of 9, index 10 of
                ' 12), so this asks whether the user re-entered the key that is already on file.
                If strLicKey = strLicKeyArray(UBound(strLicKeyArray) - 1) Then
                  ' The same key is already valid, so only the local periods are refreshed and
                  ' rewritten and no activation is used.
                  intRetCheckLicKey = CheckLicenseKeyArray(strLicKeyArray, strPath)  'check if LicKey is valid and save the changes in the license key
                  If intRetCheckLicKey > 0 Then  'valid for so many days (or months)
                    MsgBox("Your license is valid! Thank you for your support.", MsgBoxStyle.OkOnly, dialogTitle)
                    Return intRetCheckLicKey
                  ElseIf intRetCheckLicKey = -1 Then  'invalid license key
                    Return -748 '-1 - invalid lic key
                  Else  'expired license key (-99) or incorrect PC/Username (-365)
                    Return intRetCheckLicKey
                  End If
                Else
                  'activations allowed or not
                  If UBound(strLicKeyArray) = 8 Then
                    ' A different trial key is accepted only while the stored record is still the
                    ' initial one. A record that already holds an activated key makes this branch
                    ' reject it.
                    If strLicKeyArray(UBound(strLicKeyArray) - 1) = "Initial_File_for_the_rollingPlan" Then  'still has 4 periods (not activated)
                      Dim strActivationsLeft As String = GetLicElementValue(chLicResponseReceived, "activations_left")
                      ' Non-numeric values fall through to the "not valid" message instead of
                      ' leading to an activation.
                      If IsNumeric(strActivationsLeft) Then    'can be a number or "unlimeted"
                        Dim intActivationsLeft As Integer = strActivationsLeft
                        If intActivationsLeft > 0 Then
                          'activate again
                          Dim AskMsg As String = ""
                          If intActivationsLeft = 1 Then
                            strActivationsLeft = "There is just one activation left for this License Key! Would you like to use it?"
                          Else
                            strActivationsLeft = "There are " & intActivationsLeft & " activations left for this License Key! Would you like to activate it again?"
                          End If
                          AskMsg = strActivationsLeft
                          ' Activating uses up one of the service's remaining activations, so the
                          ' user is asked first. Answering No returns -748 and leaves the file
                          ' unchanged.
                          If MsgBox(AskMsg, MsgBoxStyle.YesNo, dialogTitle) = vbYes Then
                            Return ActivateLicKeyAndUpdateLicFile(licExpEDD, strLicKey, strPath, "rollingPlan 1.0 - 15 Days Trial Key", dialogTitle)
                          Else
                            Return -748
                          End If
                        Else    'no more activations
                          MsgBox("There are no more activations left for this License Key! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                          Return -748
                        End If
                      Else
                        MsgBox("The License Key you have entered is not valid! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                        Return -748
                      End If
                    Else
                      MsgBox("The License Key you have entered is not approriate! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                      Return -748
                    End If
                  Else    'unexpected key structure
                    MsgBox("The License Key you have entered is not approriate! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                    Return -748
                  End If
                End If
              Case "invalid"  ' "invalid"  'not actually activate the license key
                MsgBox("The license code you have entered is not valid! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case "inactive" ' "inactive"  'not registered or activated
                ' An inactive key that matches the stored one is activated directly, without
                ' asking.
                If strLicKey = strLicKeyArray(UBound(strLicKeyArray) - 1) Then
                  Return ActivateLicKeyAndUpdateLicFile(licExpEDD, strLicKey, strPath, "rollingPlan 1.0 - 15 Days Trial Key", dialogTitle)
                Else
                  ' For a different inactive trial key the same initial-record rule as in the
                  ' valid branch applies.
                  If UBound(strLicKeyArray) = 8 Then
                    If strLicKeyArray(UBound(strLicKeyArray) - 1) = "Initial_File_for_the_rollingPlan" Then  'still has 4 periods (not activated)
                      Return ActivateLicKeyAndUpdateLicFile(licExpEDD, strLicKey, strPath, "rollingPlan 1.0 - 15 Days Trial Key", dialogTitle)
                    Else
                      MsgBox("The License Key you have entered is not approriate! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                      Return -748
                    End If
                  Else
                    MsgBox("The License Key you have entered is not approriate! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                    Return -748
                  End If
                End If
              Case "disabled" ' "disabled"  'refunded
                MsgBox("The license code you have entered is valid, but has been disabled! Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case Else
                MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
            End Select
          Else
            MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
            Return -748
          End If
        End If
      Else '12 months license key
        ' Unlike the trial branch, a different one-year key may replace any stored record, whether
        ' initial or not.
        dialogTitle = "One Year License Key Activation"
        Dim licExpEDD As New EDD_Licence()
        If licExpEDD IsNot Nothing Then
          ' The item name here contains a non-ASCII dash and is sent exactly as written.
          Dim chLicResponseReceived() As String = licExpEDD.EDDLicense("CheckLicense", "https://vendor.example?edd_action=check_license&item_name=", "rollingPlan 1.0 – One Year License Key", "&license=" & strLicKey)
          If chLicResponseReceived IsNot Nothing Then
            Dim chLicResponse As String = GetLicElementValue(chLicResponseReceived, "license")
            Select Case chLicResponse
              Case "expired"  ' "expired"
                MsgBox("Your License Key is either invalid, or has expired! Please, contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case "valid"
                If strLicKey = strLicKeyArray(UBound(strLicKeyArray) - 1) Then
                  intRetCheckLicKey = CheckLicenseKeyArray(strLicKeyArray, strPath)  'check if LicKey is valid and save the changes in the license key
                  If intRetCheckLicKey > 0 Then  'valid for so many days (or months)
                    MsgBox("Your license is valid! Thank you for your support.", MsgBoxStyle.OkOnly, dialogTitle)
                    Return intRetCheckLicKey
                  ElseIf intRetCheckLicKey = -1 Then  'invalid license key
                    Return -748 '-1 - invalid lic key
                  Else  'expired license key (-99) or incorrect PC/Username (-365)
                    Return intRetCheckLicKey
                  End If
                Else
                  'activations allowed or not
                  Dim strActivationsLeft As String = GetLicElementValue(chLicResponseReceived, "activations_left")
                  ' Only a numeric count of remaining activations is acted upon; anything else
                  ' ends with the not-valid message.
                  If IsNumeric(strActivationsLeft) Then    'can be a number or "unlimeted"
                    Dim intActivationsLeft As Integer = strActivationsLeft
                    If intActivationsLeft > 0 Then
                      'activate again
                      Dim AskMsg As String = ""
                      If intActivationsLeft = 1 Then
                        strActivationsLeft = "There is just one activation left for this License Key! Would you like to use it?"
                      Else
                        strActivationsLeft = "There are " & intActivationsLeft & " activations left for this License Key! Would you like to activate it again?"
                      End If
                      AskMsg = strActivationsLeft
                      If MsgBox(AskMsg, MsgBoxStyle.YesNo, dialogTitle) = vbYes Then
                        Return ActivateLicKeyAndUpdateLicFile(licExpEDD, strLicKey, strPath, "rollingPlan 1.0 – One Year License Key", dialogTitle)
                      Else
                        Return -748
                      End If
                    Else    'no more activations
                      MsgBox("There are no more activations left for this License Key! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                      Return -748
                    End If
                  Else
                    'invalid license key
                    MsgBox("The License Key you have entered is not valid! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                    Return -748
                  End If
                End If
              Case "invalid"  ' "invalid"  'not actually activate the license key
                MsgBox("The license code you have entered is not valid! Please, check and try again, or contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case "inactive" ' "inactive"  'not registered or activated
                ' Any inactive one-year key is activated without the initial-record check used for
                ' trial keys.
                Return ActivateLicKeyAndUpdateLicFile(licExpEDD, strLicKey, strPath, "rollingPlan 1.0 – One Year License Key", dialogTitle)
              Case "disabled" ' "disabled"  'refunded
                MsgBox("The license code you have entered is valid, but has been disabled! Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
              Case Else
                MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
                Return -748
            End Select
          Else
            MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly, dialogTitle)
            Return -748
          End If
        End If
      End If
      ' Reached only when licExpEDD is Nothing in the one-year branch, since every other path
      ' returns.
      Return -748
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -748
    End Try
  End Function
  ''' <summary>
  ''' Activates a key with the remote service and, on success, rebuilds the local record from the
  ''' reply. The reply must report success as "True" and state "valid", and must carry customer
  ''' name, email, payment ID and an expiry of the form "YYYY-MM-DD hh:mm:ss". The start date is
  ''' computed back from the expiry, a new record is built by GetLicenseKey, written with WriteKey,
  ''' and then checked and marked by CheckLicenseKey. Every failure shows a message and returns
  ''' -748, except a failed write, which returns -1.
  ''' </summary>
  Private Function ActivateLicKeyAndUpdateLicFile(ByVal licEDD As Object, ByVal strLicKey As String, ByVal strPath As String, ByVal strProductName As String, ByVal strMsgBoxTitle As String) As Long
    ' licEDD - EDD License object already created; strLicKey - old license key (read from the file) or additional license key (to be used for activation);
    ' strPath - path to save the received string from the license server (with additional info about the licensed PC/username) - excluding potential activations of license keys
    Try
      Dim retActivateCheckLicKey As Integer = -748 'initial -748; -1 - invalid lic key
      ' licEDD is typed Object, so this call is resolved at run time. It returns the reply array
      ' or Nothing.
      Dim actvLicResponseReceived() As String = licEDD.EDDLicense("ActivateLicense", "https://vendor.example?edd_action=activate_license&item_name=", strProductName, "&license=" & strLicKey)    'activate license key
      If actvLicResponseReceived IsNot Nothing Then
        ' Compared with the exact text "True"; any other spelling, or a missing entry, counts as a
        ' failed request.
        Dim actvLicResp As String = GetLicElementValue(actvLicResponseReceived, "success") 'check to see if the license key is activated and if the request has been valid
        If actvLicResp = "True" Then
          ' Five dashes selects the 15-day daily layout below, and any other count selects the
          ' 12-month layout.
          Dim intLngOfKey As Integer = LicKey2Array(strLicKey, "-") 'check the LicKey structure and the number of its parts
          Dim chLicResp As String = GetLicElementValue(actvLicResponseReceived, "license") 'check the license state (actived, user is allowed to use)... 
          Select Case chLicResp
            Case "expired"  ' "expired"
              MsgBox("Your License Key is either invalid, or has expired! Please, contact support@vendor.example")
              Return -748
            Case "valid"
              Dim strCustomerName As String = GetLicElementValue(actvLicResponseReceived, "customer_name")
              Dim strCustomerEmail As String = GetLicElementValue(actvLicResponseReceived, "customer_email")
              Dim strPurchaseID As String = GetLicElementValue(actvLicResponseReceived, "payment_id")
              Dim strExpires As String = GetLicElementValue(actvLicResponseReceived, "expires")
              ' All four values are needed to build the new record, so an empty one is treated as
              ' bad data from the server.
              If strCustomerName <> "" AndAlso strCustomerEmail <> "" AndAlso strPurchaseID <> "" AndAlso strExpires <> "" Then
                ' Only the part before the first space is kept. An expiry with no space, or one
                ' that starts with a space, is rejected.
                Dim intPos As Integer = strExpires.IndexOf(" ")
                If intPos > 0 Then
                  strExpires = strExpires.Substring(0, intPos)
                  ' Non-key mode splits "YYYY-MM-DD" on "-" into year, month and day, without the
                  ' minimum-length test used for keys.
                  Dim validPeriod As String() = LicKey2Array1(strExpires, "-", False)  'must have 3 fields
                  If validPeriod IsNot Nothing Then
                    If UBound(validPeriod) >= 2 Then
                      If IsNumeric(validPeriod(0)) AndAlso IsNumeric(validPeriod(1)) AndAlso IsNumeric(validPeriod(2)) Then
                        ' DateSerial takes the numeric strings through implicit conversion, and
                        ' only the first three parts are used.
                        Dim valDate As Date = DateSerial(validPeriod(0), validPeriod(1), validPeriod(2))
                        Dim ExpLicKey As String = ""
                        If intLngOfKey = 5 Then
                          ' Trial: the start is expiry - 15 days and GetTimePeriod produces 15
                          ' daily entries from there, covering expiry - 15 through expiry - 1. The
                          ' record uses the initial layout with the real key in the key field, so
                          ' it has 9 parts and no customer fields.
                          valDate = valDate.AddDays(-15) 'daysDiff = -15
                          ExpLicKey = GetLicenseKey(valDate.Year, valDate.Month, valDate.Day, True, strLicKey, 15, strCustomerName, strCustomerEmail, strPurchaseID)  '15 periods - 15 days
                        Else
                          ' One year: the start is expiry - 12 months, and GetTimePeriod type 6
                          ' yields 13 entries one month apart, so the last one normally falls on
                          ' the expiry date. This record uses the 12-part layout with customer
                          ' fields.
                          valDate = valDate.AddMonths(-12) 'monthsdiff = -12
                          ExpLicKey = GetLicenseKey(valDate.Year, valDate.Month, valDate.Day, False, strLicKey, 12, strCustomerName, strCustomerEmail, strPurchaseID)  '12 periods - 1 year
                        End If
                        ' GetLicenseKey returns "" when a machine value could not be read or the
                        ' period list could not be built.
                        If ExpLicKey <> "" Then
                          If WriteKey(strPath, ExpLicKey) Then  'create the license key file (check is made if expired and action according to the result)
                            ' Reading the freshly written record back through CheckLicenseKey
                            ' validates it against this machine and marks entries already past, so
                            ' the value returned is the days left.
                            retActivateCheckLicKey = CheckLicenseKey(ExpLicKey, strPath)   'check if LicKey is valid
                            If retActivateCheckLicKey > 0 Then  'valid for so many days (or months)
                              Return retActivateCheckLicKey
                            ElseIf retActivateCheckLicKey = -1 Then 'invalid license key
                              Return -748 ' -1 - invalid lic key
                            Else  'expired license key (-99) or incorrect PC/Username (-365)
                              Return retActivateCheckLicKey
                            End If
                          Else
                            Return -1  '-1 - invalid lic key
                          End If
                        Else
                          MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)
                          Return -748
                        End If
                      Else
                        MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)
                        Return -748
                      End If
                    Else
                      MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)
                      Return -748
                    End If
                  Else
                    MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)
                    Return -748
                  End If
                Else
                  MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)
                  Return -748
                End If
              Else
                MsgBox("Unexpected Error. Please,contact support@vendor.example", MsgBoxStyle.OkOnly)    'problem with data from the license server
                Return -748
              End If
            Case "invalid"  ' "invalid"  'not actually activate the license key
              MsgBox("The License Key you have entered is not valid! Please, check and try again,or contact support@vendor.example")
              Return -748
            Case "inactive" ' "inactive"  'not registered or activated
              MsgBox("Unable to activate License! Please,try again, or contact support@vendor.example")
              Return -748
            Case "disabled" ' "disabled"  'refunded
              MsgBox("The License Key you have entered is valid, but has been disabled! Please,contact support@vendor.example")
              Return -748
            Case Else
              MsgBox("Unexpected Error. Please,contact support@vendor.example")
              Return -748
          End Select
        Else
          MsgBox("Unable to activate License Key! Please,try again, or contact support@vendor.example") 'ActivateLicense failed to initiate the request
          Return -748
        End If
      Else
        MsgBox("Unexpected Error. Please,contact support@vendor.example") 'ActivateLicense Null Result - there is license object, but the request failed
        Return -748
      End If
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -748
    End Try
  End Function
  ''' <summary>
  ''' Parses a stored record, checks that it belongs to this account and machine, and updates its
  ''' period entries for today. Returns the days left (from today to the last entry, counting
  ''' today), -99 once the last entry is two or more days past, -365 for another account or
  ''' hardware, -297 for an initial record, and -1 for any structural or write failure. On success
  ''' the file at strPath is rewritten with the updated record.
  ''' </summary>
  Private Function CheckLicenseKey(ByVal licenseKey As String, ByVal strPath As String) As Long
    Try
      Dim intLngOfKey As Integer = -1
      ' In key mode, a record of 10 characters or fewer, one that starts with "/", or one with an
      ' empty part between delimiters yields Nothing.
      Dim strArrInpLicKey As String() = LicKey2Array1(licenseKey, "/", True)
      If strArrInpLicKey IsNot Nothing Then
        If UBound(strArrInpLicKey) = 8 Or UBound(strArrInpLicKey) = 11 Then
          If UBound(strArrInpLicKey) = 8 Then
            ' Index 7 of the 9-part layout holds the initial marker until a real key is activated.
            If strArrInpLicKey(7) = "Initial_File_for_the_rollingPlan" Then
              Return -297
            End If
          End If
          Dim CurrPCUser As String = ""
          ' The current Windows account's SID string is what records store at index 3.
          Dim CurrPCUserName As WindowsIdentity = New WindowsIdentity(WindowsIdentity.GetCurrent().Token)
          If CurrPCUserName IsNot Nothing Then
            CurrPCUser = CurrPCUserName.User.ToString
            CurrPCUserName = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
          End If
          Dim CurrPCProcessor As String = GetProcessorID()
          Dim CurrPCBaseBoard As String = GetBaseBoard()
          ' Exact string comparison against parts 3, 4 and 5. Any change in account, processor IDs
          ' or baseboard serials yields -365.
          If CurrPCUser = strArrInpLicKey(3) AndAlso CurrPCProcessor = strArrInpLicKey(4) AndAlso CurrPCBaseBoard = strArrInpLicKey(5) Then
            ' The key field decides the period type: five dashes means a daily trial record.
            Dim intLngOfLastPart As Integer = LicKey2Array(strArrInpLicKey(UBound(strArrInpLicKey) - 1), "-")
            If intLngOfLastPart = 5 Then  'so many days (15)
              ' KeyPeriod2Array returns Nothing unless the period text splits into exactly 13 or
              ' 15 entries of eleven characters.
              Dim dataLastKeyPart As Object = KeyPeriod2Array(strArrInpLicKey(UBound(strArrInpLicKey)))
              If dataLastKeyPart IsNot Nothing Then
                ' A daily record needs 15 entries; a 13-entry monthly text in this branch is
                ' rejected.
                If UBound(dataLastKeyPart) = 14 Then 'daily periods
                  If CheckPeriodConsistency(dataLastKeyPart) Then
                    ' The last entry is the final covered date. Each entry is "YYYY-MM-DD" plus a
                    ' one-character used mark, so year, month and day are read at offsets 0, 5 and
                    ' 8.
                    Dim strPeriod As String = dataLastKeyPart(UBound(dataLastKeyPart))
                    Dim Ypart As String = strPeriod.Substring(0, 4)
                    Dim Mpart As String = strPeriod.Substring(5, 2)
                    Dim Dpart As String = strPeriod.Substring(8, 2)
                    Dim dtEndPeriod As Date = DateSerial(Ypart, Mpart, Dpart)
                    Dim dtTodaysDate As New Date
                    dtTodaysDate = DateTime.Today
                    ' Today is counted inclusively: if the last entry is today the result is 1,
                    ' tomorrow gives 2 and yesterday 0. Two days ago gives -1, which the check
                    ' below turns into -99.
                    Dim daysDiff As Long = DateDiff(DateInterval.Day, dtTodaysDate, dtEndPeriod) + 1
                    If daysDiff >= 0 Then
                      ' MarkPeriods fails when an entry dated today or later is already marked
                      ' used, which happens after the clock has moved back, or when an entry
                      ' carries neither mark.
                      If Not MarkPeriods(dataLastKeyPart, dtTodaysDate) Then
                        Return -1
                      End If
                      ' Entries are joined back without separators and keep their 11-character
                      ' width, so KeyPeriod2Array can split them again.
                      Dim strNewPeriods As String = ""
                      For i = LBound(dataLastKeyPart) To UBound(dataLastKeyPart)
                        strNewPeriods += dataLastKeyPart(i)
                      Next i
                      ' The other key parts stay as they were; only the period text is replaced
                      ' before the record is rejoined with "/" and a trailing "/".
                      strArrInpLicKey(UBound(strArrInpLicKey)) = strNewPeriods
                      licenseKey = ""
                      For i = LBound(strArrInpLicKey) To UBound(strArrInpLicKey)
                        licenseKey += strArrInpLicKey(i) & "/"
                      Next i
                      ' Writing back persists the used marks, so later checks see which entries
                      ' have already passed.
                      If WriteKey(strPath, licenseKey) Then  'create the license key file (check is made if expired and action according to the result)
                        Return daysDiff
                      Else
                        Return -1
                      End If
                    Else
                      Return -99  'license period expired, but valid license key
                    End If
                  Else
                    Return -1
                  End If
                Else
                  Return -1
                End If
              Else
                Return -1
              End If
            Else  ' so many months
              ' Any key without exactly five dashes, including one that failed the length test, is
              ' treated as monthly.
              Dim dataLastKeyPart As Object = KeyPeriod2Array(strArrInpLicKey(UBound(strArrInpLicKey)))  'one year = 12 months + 1 title
              If dataLastKeyPart IsNot Nothing Then
                ' A monthly record holds 13 entries: the start date plus 12 monthly steps.
                If UBound(dataLastKeyPart) = 12 Then 'year
                  If CheckPeriodConsistency(dataLastKeyPart) Then
                    Dim strPeriod As String = dataLastKeyPart(UBound(dataLastKeyPart))
                    Dim Ypart As String = strPeriod.Substring(0, 4)
                    Dim Mpart As String = strPeriod.Substring(5, 2)
                    Dim Dpart As String = strPeriod.Substring(8, 2)
                    Dim dtEndPeriod As Date = DateSerial(Ypart, Mpart, Dpart)
                    Dim dtTodaysDate As New Date
                    dtTodaysDate = DateTime.Today
                    Dim daysDiff As Long = DateDiff(DateInterval.Day, dtTodaysDate, dtEndPeriod) + 1
                    If daysDiff >= 0 Then
                      If Not MarkPeriods(dataLastKeyPart, dtTodaysDate) Then
                        Return -1
                      End If
                      Dim strNewPeriods As String = ""
                      For i = LBound(dataLastKeyPart) To UBound(dataLastKeyPart)
                        strNewPeriods += dataLastKeyPart(i)
                      Next i
                      strArrInpLicKey(UBound(strArrInpLicKey)) = strNewPeriods
                      licenseKey = ""
                      For i = LBound(strArrInpLicKey) To UBound(strArrInpLicKey)
                        licenseKey += strArrInpLicKey(i) & "/"
                      Next i
                      If WriteKey(strPath, licenseKey) Then  'create the license key file (check is made if expired and action according to the result)
                        Return daysDiff
                      Else
                        Return -1
                      End If
                    Else
                      Return -99  'license period expired, but valid license key
                    End If
                  Else
                    Return -1
                  End If
                Else
                  Return -1
                End If
              Else
                Return -1
              End If
            End If
          Else  'incorrect PC user
            Return -365
          End If
        Else
          Return -1
        End If
      Else
        Return -1
      End If
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Performs the same checks and update as CheckLicenseKey, but starts from a record that is
  ''' already split into parts, as Check_KeyEntry passes it. Arrays are reference types, so
  ''' replacing the last element with the updated period text also changes the caller's array.
  ''' Return codes match CheckLicenseKey.
  ''' </summary>
  Private Function CheckLicenseKeyArray(ByVal licKeyArray As String(), ByVal strPath As String) As Long
    Try
      Dim intLngOfKey As Integer = -1
      If licKeyArray IsNot Nothing Then
        Dim strLicKey As String = ""
        ' Accepts the same 9-part and 12-part layouts as CheckLicenseKey.
        If UBound(licKeyArray) = 8 Or UBound(licKeyArray) = 11 Then
          If UBound(licKeyArray) = 8 Then
            If licKeyArray(7) = "Initial_File_for_the_rollingPlan" Then
              Return -297
            End If
          End If
          Dim CurrPCUser As String = ""
          Dim CurrPCUserName As WindowsIdentity = New WindowsIdentity(WindowsIdentity.GetCurrent().Token)
          If CurrPCUserName IsNot Nothing Then
            CurrPCUser = CurrPCUserName.User.ToString
            CurrPCUserName = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
          End If
          Dim CurrPCProcessor As String = GetProcessorID()
          Dim CurrPCBaseBoard As String = GetBaseBoard()
          ' The machine binding uses the same parts 3 to 5 as CheckLicenseKey.
          If CurrPCUser = licKeyArray(3) AndAlso CurrPCProcessor = licKeyArray(4) AndAlso CurrPCBaseBoard = licKeyArray(5) Then
            Dim intLngOfLastPart As Integer = LicKey2Array(licKeyArray(UBound(licKeyArray) - 1), "-")
            If intLngOfLastPart = 5 Then  'so many days (15)
              Dim dataLastKeyPart As Object = KeyPeriod2Array(licKeyArray(UBound(licKeyArray)))
              If dataLastKeyPart IsNot Nothing Then
                If UBound(dataLastKeyPart) = 14 Then 'daily periods
                  If CheckPeriodConsistency(dataLastKeyPart) Then
                    Dim strPeriod As String = dataLastKeyPart(UBound(dataLastKeyPart))
                    Dim Ypart As String = strPeriod.Substring(0, 4)
                    Dim Mpart As String = strPeriod.Substring(5, 2)
                    Dim Dpart As String = strPeriod.Substring(8, 2)
                    Dim dtEndPeriod As Date = DateSerial(Ypart, Mpart, Dpart)
                    Dim dtTodaysDate As New Date
                    dtTodaysDate = DateTime.Today
                    Dim daysDiff As Long = DateDiff(DateInterval.Day, dtTodaysDate, dtEndPeriod) + 1
                    If daysDiff >= 0 Then
                      If Not MarkPeriods(dataLastKeyPart, dtTodaysDate) Then
                        Return -1
                      End If
                      Dim strNewPeriods As String = ""
                      For i = LBound(dataLastKeyPart) To UBound(dataLastKeyPart)
                        strNewPeriods += dataLastKeyPart(i)
                      Next i
                      ' This assignment is also visible in the array held by the caller.
                      licKeyArray(UBound(licKeyArray)) = strNewPeriods
                      strLicKey = ""
                      For i = LBound(licKeyArray) To UBound(licKeyArray)
                        strLicKey += licKeyArray(i) & "/"
                      Next i
                      If WriteKey(strPath, strLicKey) Then  'create the license key file (check is made if expired and action according to the result)
                        Return daysDiff
                      Else
                        Return -1
                      End If
                    Else
                      Return -99  'license period expired, but valid license key
                    End If
                  Else
                    Return -1
                  End If
                Else
                  Return -1
                End If
              Else
                Return -1
              End If
            Else  ' so many months
              Dim dataLastKeyPart As Object = KeyPeriod2Array(licKeyArray(UBound(licKeyArray)))  'one year = 12 months + 1 title
              If dataLastKeyPart IsNot Nothing Then
                If UBound(dataLastKeyPart) = 12 Then 'year
                  If CheckPeriodConsistency(dataLastKeyPart) Then
                    Dim strPeriod As String = dataLastKeyPart(UBound(dataLastKeyPart))
                    Dim Ypart As String = strPeriod.Substring(0, 4)
                    Dim Mpart As String = strPeriod.Substring(5, 2)
                    Dim Dpart As String = strPeriod.Substring(8, 2)
                    Dim dtEndPeriod As Date = DateSerial(Ypart, Mpart, Dpart)
                    Dim dtTodaysDate As New Date
                    dtTodaysDate = DateTime.Today
                    Dim daysDiff As Long = DateDiff(DateInterval.Day, dtTodaysDate, dtEndPeriod) + 1
                    If daysDiff >= 0 Then
                      If Not MarkPeriods(dataLastKeyPart, dtTodaysDate) Then
                        Return -1
                      End If
                      Dim strNewPeriods As String = ""
                      For i = LBound(dataLastKeyPart) To UBound(dataLastKeyPart)
                        strNewPeriods += dataLastKeyPart(i)
                      Next i
                      licKeyArray(UBound(licKeyArray)) = strNewPeriods
                      strLicKey = ""
                      For i = LBound(licKeyArray) To UBound(licKeyArray)
                        strLicKey += licKeyArray(i) & "/"
                      Next i
                      If WriteKey(strPath, strLicKey) Then  'create the license key file (check is made if expired and action according to the result)
                        Return daysDiff
                      Else
                        Return -1
                      End If
                    Else
                      Return -99  'license period expired, but valid license key
                    End If
                  Else
                    Return -1
                  End If
                Else
                  Return -1
                End If
              Else
                Return -1
              End If
            End If
          Else  'incorrect PC user
            Return -365
          End If
        Else
          Return -1
        End If
      Else
        Return -1
      End If
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Confirms that a period list has 15 daily or 13 monthly entries and that each entry's date is
  ''' exactly one day, or one calendar month, after the previous one. A non-numeric date part or a
  ''' too-short entry ends in False, and an exception additionally shows a message box.
  ''' </summary>
  Private Function CheckPeriodConsistency(ByVal strLicTimePeriodArr As String()) As Boolean 'check for STRING datatype checked first
    'Return value: True -> consistent; False -> not consistent
    Try
      Dim intMinBound As Integer = LBound(strLicTimePeriodArr)
      Dim intMaxBound As Integer = UBound(strLicTimePeriodArr)
      ' The UBound decides the step unit used below: 14 means days and 12 means months.
      If intMaxBound = 14 OrElse intMaxBound = 12 Then
        ' Only the first entry's parts are tested here; each later entry is tested inside the loop
        ' before its date is built.
        If IsNumeric(strLicTimePeriodArr(intMinBound).Substring(0, 4)) AndAlso IsNumeric(strLicTimePeriodArr(intMinBound).Substring(5, 2)) AndAlso IsNumeric(strLicTimePeriodArr(intMinBound).Substring(8, 2)) Then
          Dim varBucketBegDate As Long
          For idx As Integer = intMinBound + 1 To intMaxBound
            If IsNumeric(strLicTimePeriodArr(idx).Substring(0, 4)) AndAlso IsNumeric(strLicTimePeriodArr(idx).Substring(5, 2)) AndAlso IsNumeric(strLicTimePeriodArr(idx).Substring(8, 2)) Then
              Dim prevDate As Date = DateSerial(strLicTimePeriodArr(idx - 1).Substring(0, 4), strLicTimePeriodArr(idx - 1).Substring(5, 2), strLicTimePeriodArr(idx - 1).Substring(8, 2))
              Dim currDate As Date = DateSerial(strLicTimePeriodArr(idx).Substring(0, 4), strLicTimePeriodArr(idx).Substring(5, 2), strLicTimePeriodArr(idx).Substring(8, 2))
              If intMaxBound = 14 Then  'daily type
                ' For daily entries, a difference of 0 days and one of 2 days both fail the test
                ' below.
                varBucketBegDate = DateDiff(DateInterval.Day, prevDate, currDate)
              ElseIf intMaxBound = 12 Then  'monthly type
                ' DateDiff by month compares calendar months only, so a day-31 entry followed by a
                ' day-30 entry in the next month still counts as one month.
                varBucketBegDate = DateDiff(DateInterval.Month, prevDate, currDate)
              End If
              ' A gap, a repeated entry or a reversed pair breaks the chain of consecutive
              ' periods.
              If varBucketBegDate <= 0 Or varBucketBegDate > 1 Then  ' consecutive periods are expected
                Return False
              End If
            Else
              Return False
            End If
          Next idx
        Else
          Return False
        End If
      Else
        Return False
      End If
      Return True
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Builds a license record for the current account and machine from a start date. The initial
  ''' layout (blnInitial True) has 9 parts: a three-part header, SID, processor IDs, baseboard
  ''' serials, period count, key text and daily entries. The other layout inserts customer name,
  ''' email and purchase ID before the key and uses monthly entries. Returns "" when any machine
  ''' value is missing or the period list fails.
  ''' </summary>
  Private Function GetLicenseKey(ByVal iniYear As Object, ByVal iniVar As Object, ByVal iniDay As Object, ByVal blnInitial As Boolean, ByVal licenseKey As String, ByVal intNumOfPeriods As Integer, ByVal strCustomerName As String, ByVal strCustomerEmail As String, ByVal strPurchaseID As String) As String
    Try
      Dim strValidPeriod As String = ""
      Dim strCurrPCUser As String = ""
      ' The SID string of the current account is what binds the record to that account.
      Dim CurrPCUserName As WindowsIdentity = New WindowsIdentity(WindowsIdentity.GetCurrent().Token)
      If CurrPCUserName IsNot Nothing Then
        strCurrPCUser = CurrPCUserName.User.ToString
        CurrPCUserName = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
      End If
      Dim strCurrPCProcessor As String = GetProcessorID()
      Dim strCurrPCBaseBoard As String = GetBaseBoard()
      ' All three machine values must be present; otherwise the empty result is returned.
      If strCurrPCUser <> "" AndAlso strCurrPCProcessor <> "" AndAlso strCurrPCBaseBoard <> "" Then
        If blnInitial Then
          ' Daily entries: intNumOfPeriods of them, starting on the given date, such as 14 for the
          ' initial record and 15 for an activated trial.
          Dim arrdtPeriodStrings As Object = GetTimePeriod(5, iniYear, iniVar, iniDay, intNumOfPeriods)
          If arrdtPeriodStrings IsNot Nothing Then
            ' The fixed header supplies three parts, which puts SID, processor IDs and baseboard
            ' serials at indexes 3, 4 and 5.
            strValidPeriod = "(c)vendor.example/rollingPlan/1.0/" & strCurrPCUser & "/" & strCurrPCProcessor & "/" & strCurrPCBaseBoard & "/"
            strValidPeriod += intNumOfPeriods.ToString & "/"
            ' The key lands at index 7, the field checked for the initial marker and compared with
            ' a re-entered key.
            strValidPeriod += licenseKey & "/"
            For periodStr = LBound(arrdtPeriodStrings) To UBound(arrdtPeriodStrings)
              strValidPeriod += arrdtPeriodStrings(periodStr)
            Next periodStr
          End If
        Else
          ' Monthly entries: intNumOfPeriods + 1 of them, so 12 gives 13.
          Dim arrdtPeriodStrings As Object = GetTimePeriod(6, iniYear, iniVar, iniDay, intNumOfPeriods)
          If arrdtPeriodStrings IsNot Nothing Then
            strValidPeriod = "(c)vendor.example/rollingPlan/1.0/" & strCurrPCUser & "/" & strCurrPCProcessor & "/" & strCurrPCBaseBoard & "/"
            strValidPeriod += intNumOfPeriods.ToString & "/"
            ' Customer name and email become parts 7 and 8 and the purchase ID part 9, which
            ' leaves the key at index 10.
            strValidPeriod += strCustomerName & "/" & strCustomerEmail & "/"
            strValidPeriod += strPurchaseID & "/"
            strValidPeriod += licenseKey & "/"
            For periodStr = LBound(arrdtPeriodStrings) To UBound(arrdtPeriodStrings)
              strValidPeriod += arrdtPeriodStrings(periodStr)
            Next periodStr
          End If
        End If
      End If
      Return strValidPeriod
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function

#End Region 'Private helper functions

#Region "Algoritahmic part"
  ''' <summary>
  ''' Cuts the concatenated period text into 11-character entries. The array is returned only for
  ''' exactly 13 or 15 entries; any other length or count gives Nothing.
  ''' </summary>
  Private Function KeyPeriod2Array(ByVal strKeyPeriod As String) As Object
    Dim arrKeyPeriod As String()
    ' The array starts with one slot, and later slots are added one at a time with ReDim Preserve.
    ReDim Preserve arrKeyPeriod(0 To 0)
    Try
      Dim intNumOfArrEntries As Integer = 0
      Dim flNumOfArrEntries As Single = 0
      ' The division gives a Double. Assigning it to Integer rounds, while the Single keeps the
      ' fraction, so the two values match only for an exact multiple of 11. Example: 165
      ' characters give 15 both times; 160 give 15 and about 14.55, so that text is rejected.
      intNumOfArrEntries = strKeyPeriod.Length / 11 'one entry (line) length in the activated key = 11 chars
      flNumOfArrEntries = strKeyPeriod.Length / 11 'one entry (line) length in the activated key = 11 chars
      If flNumOfArrEntries = intNumOfArrEntries Then
        If intNumOfArrEntries = 13 Or intNumOfArrEntries = 15 Then  '13 - monthly periods for one year; 15 - daily periods
          If intNumOfArrEntries > 0 Then
            ' The first entry is taken before the loop, and the text is then shortened by 11
            ' characters at each step.
            arrKeyPeriod(0) = strKeyPeriod.Substring(0, 11)
            Dim len As Integer = strKeyPeriod.Length
            strKeyPeriod = strKeyPeriod.Substring(11)
            For idx As Integer = 1 To intNumOfArrEntries - 1
              ReDim Preserve arrKeyPeriod(0 To UBound(arrKeyPeriod) + 1)
              arrKeyPeriod(idx) = strKeyPeriod.Substring(0, 11)
              strKeyPeriod = strKeyPeriod.Substring(11)
            Next idx
            Return arrKeyPeriod
          Else
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      Else
        Return Nothing
      End If
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Counts how many times the delimiter occurs in a 35-character key. Returns -1 for any other
  ''' length or when the delimiter is absent, and 0 when the key starts with it. Example: a key
  ''' containing five dashes returns 5, which callers treat as a trial key.
  ''' </summary>
  Private Function LicKey2Array(ByVal strKeyPeriod As String, ByVal strContrChar As String) As Integer
    'the Method is used to count how many sets of key subparts are created from a license key entry
    'return value - numver of parts of the key
    Try
      Dim KeyLng As Integer = 0
      KeyLng = strKeyPeriod.Length
      If KeyLng = 35 Then
        Dim ctKeyElements As Integer = 0
        Dim intLocContrChar As Integer = strKeyPeriod.IndexOf(strContrChar)
        If intLocContrChar > 0 Then
          ' Each pass cuts the text just after the delimiter that was found and counts that
          ' delimiter, so the count equals the number of delimiters, not the number of pieces.
          Do While intLocContrChar >= 0
            strKeyPeriod = strKeyPeriod.Substring(intLocContrChar + 1)
            intLocContrChar = strKeyPeriod.IndexOf(strContrChar)
            ctKeyElements += 1
          Loop
          Return ctKeyElements
        Else ' intLocContrChar < 0  ' invalid key
          Return intLocContrChar
        End If
      Else
        Return -1   'no match with a length with license key length
      End If
    Catch exp As System.Exception
      MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Splits a string on a delimiter into its pieces. A trailing delimiter adds no empty piece,
  ''' while a leading delimiter or two delimiters in a row make it return Nothing. Key mode (blnKey
  ''' True) also requires more than 10 characters. The other branch runs the same logic without that
  ''' test and is used for "YYYY-MM-DD" dates.
  ''' </summary>
  Private Function LicKey2Array1(ByVal strKeyPeriod As String, ByVal strContrChar As String, ByVal blnKey As Boolean) As Object
    'splits a license key (or a date) into its parts by the delimiter
    'return value - array of the parts of the key
    Dim arrKeyPeriod As String()
    ReDim Preserve arrKeyPeriod(0 To 0)
    Try
      If blnKey Then
        Dim KeyLng As Integer = 0
        KeyLng = strKeyPeriod.Length
        If KeyLng > 10 Then  '10 is a minimal length for 4 key parts
          Dim ctKeyElements As Integer = 0
          Dim intLocContrChar As Integer = strKeyPeriod.IndexOf(strContrChar)
          ' The first piece must be non-empty. A string that starts with the delimiter, or does
          ' not contain it at all, returns Nothing.
          If intLocContrChar > 0 Then
            arrKeyPeriod(0) = strKeyPeriod.Substring(0, intLocContrChar)
            strKeyPeriod = strKeyPeriod.Substring(intLocContrChar + 1)
            Dim idx As Integer = 1
            ' The array grows by one slot on every pass, so at the check below UBound equals idx
            ' unless the previous pass found a delimiter at position 0.
            Do While intLocContrChar >= 0
              ReDim Preserve arrKeyPeriod(0 To UBound(arrKeyPeriod) + 1)
              intLocContrChar = strKeyPeriod.IndexOf(strContrChar)
              If intLocContrChar > 0 Then
                arrKeyPeriod(idx) = strKeyPeriod.Substring(0, intLocContrChar)
                strKeyPeriod = strKeyPeriod.Substring(intLocContrChar + 1)
                idx += 1
              Else
                ' UBound above idx means the previous pass saw a delimiter at position 0, i.e. an
                ' empty piece, and the whole split is rejected.
                If UBound(arrKeyPeriod) > idx Then
                  Return Nothing
                Else
                  ' With no delimiter left, the remaining text is the last piece. An empty
                  ' remainder comes from a trailing delimiter, and the spare slot is then removed.
                  If strKeyPeriod <> "" Then
                    arrKeyPeriod(idx) = strKeyPeriod
                  Else
                    ReDim Preserve arrKeyPeriod(0 To UBound(arrKeyPeriod) - 1)
                  End If
                End If
              End If
            Loop
            Return arrKeyPeriod
          Else ' intLocContrChar < 0  ' invalid key
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      Else
        ' Same algorithm as the key branch, only without the minimum-length test.
        Dim ctKeyElements As Integer = 0
        Dim intLocContrChar As Integer = strKeyPeriod.IndexOf(strContrChar)
        If intLocContrChar > 0 Then
          arrKeyPeriod(0) = strKeyPeriod.Substring(0, intLocContrChar)
          strKeyPeriod = strKeyPeriod.Substring(intLocContrChar + 1)
          Dim idx As Integer = 1
          Do While intLocContrChar >= 0
            ReDim Preserve arrKeyPeriod(0 To UBound(arrKeyPeriod) + 1)
            intLocContrChar = strKeyPeriod.IndexOf(strContrChar)
            If intLocContrChar > 0 Then
              arrKeyPeriod(idx) = strKeyPeriod.Substring(0, intLocContrChar)
              strKeyPeriod = strKeyPeriod.Substring(intLocContrChar + 1)
              idx += 1
            Else
              If UBound(arrKeyPeriod) > idx Then
                Return Nothing
              Else
                If strKeyPeriod <> "" Then
                  arrKeyPeriod(idx) = strKeyPeriod
                Else
                  ReDim Preserve arrKeyPeriod(0 To UBound(arrKeyPeriod) - 1)
                End If
              End If
            End If
          Loop
          Return arrKeyPeriod
        Else ' intLocContrChar < 0  ' invalid key
          Return Nothing
        End If
      End If
    Catch exp As System.Exception
      MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Looks up a named value in a reply array whose entries read "name;Value:value". Returns the
  ''' text after ";Value:" from the first entry whose name matches exactly, or "" when none does.
  ''' </summary>
  Private Function GetLicElementValue(ByVal strArr As String(), ByVal strKeyVal As String) As String
    Try
      Dim strLicKeyValue As String = ""
      Dim intIdxCharFrom As Integer
      ' An array with a single entry (UBound 0) returns "" without being searched.
      If UBound(strArr) > 0 Then
        For i = LBound(strArr) To UBound(strArr)
          ' An entry without the separator, or one that begins with it, has no name and is
          ' skipped.
          intIdxCharFrom = strArr(i).IndexOf(";Value:")
          If intIdxCharFrom > 0 Then
            If strKeyVal = strArr(i).Substring(0, intIdxCharFrom) Then
              ' 7 is the length of ";Value:", so the value starts right after the separator.
              Return strArr(i).Substring(intIdxCharFrom + 7)
            End If
          End If
        Next i
        'if cannot find -> returns ""
        Return strLicKeyValue
      Else
        Return ""
      End If
    Catch exp As System.Exception
      MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Walks the period entries in place and marks as used every entry dated before dtCurrDate, by
  ''' turning its "." into "|". Entries dated today or later must still carry "."; an entry that is
  ''' already "|" there, or has neither mark, makes the method return False, possibly after earlier
  ''' entries were already changed. Example: entries for days D1, D2, D3 with today D2 become "D1|",
  ''' "D2." and "D3.".
  ''' </summary>
  Private Function MarkPeriods(ByRef strArr As String(), ByVal dtCurrDate As Date) As Boolean
    Try
      For i = LBound(strArr) To UBound(strArr)
        Dim Ypart As String = strArr(i).Substring(0, 4)
        Dim Mpart As String = strArr(i).Substring(5, 2)
        Dim Dpart As String = strArr(i).Substring(8, 2)
        If IsNumeric(Ypart) And IsNumeric(Mpart) And IsNumeric(Dpart) Then
          Dim dtEndPeriod As Date = DateSerial(Ypart, Mpart, Dpart)
          ' Compare gives 0 or less when the current date is on or before the entry date, so
          ' today's entry stays unused.
          If DateTime.Compare(dtCurrDate, dtEndPeriod) <= 0 Then  'if before the END of the tested period then it is not used at the current date yet
            If strArr(i).Contains(".") Then
              'OK
            Else
              Return False  '...the separator should be "." otherwise - an error...
            End If
          Else  'if current date is after the dtEndPeriod - then the config Period is used fully...
            If strArr(i).Contains(".") Then
              ' A past entry that still shows "." is marked as used here.
              strArr(i) = strArr(i).Replace(".", "|") 'mark the period as used
            ElseIf strArr(i).Contains("|") Then
              'OK
            Else
              ' An entry carrying neither mark cannot be classified, so the whole list is
              ' rejected.
              Return False  '...the separator should be ".", or "|" otherwise - an error...
            End If
          End If
        Else
          Return False  'not a date
        End If
      Next i
      Return True
    Catch exp As System.Exception
      MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return False
    End Try
  End Function

#End Region 'Algoritahmic part

#Region "Reading/Writing License Key"
  ''' <summary>
  ''' Reads and decrypts the license file at strPath. The AES key and IV are rebuilt from this
  ''' machine's processor IDs and baseboard serials, so only the same machine values reproduce the
  ''' key and IV that WriteKey used. Returns "file@missing" when the file does not exist and "" on
  ''' any failure.
  ''' </summary>
  Public Function GetKey(ByVal strPath As String) As String 'license key read from the cache file
    Try
      Dim KeyProc As String = ""
      Using AES As New RijndaelManaged()
        Dim strProcessorID = GetProcessorID()
        Dim strBaseBoard = GetBaseBoard()
        ' The key text is the processor IDs padded with baseboard text. The IV takes the same two
        ' inputs in the opposite order, so key and IV differ.
        Dim strKeyPartInp As String = BuildReasonableKeys(strProcessorID, strBaseBoard)
        Dim strKeyPartOut As String = BuildReasonableKeys(strBaseBoard, strProcessorID)

        ' The ASCII bytes of the 16-character text give a 16-byte key (128 bits) and a 16-byte IV.
        ' An empty text gives an empty array, whose assignment throws and ends in the Catch.
        AES.Key = System.Text.Encoding.ASCII.GetBytes(strKeyPartInp)
        AES.IV = System.Text.Encoding.ASCII.GetBytes(strKeyPartOut)

        If file.exists((strPath)) Then
          Using FStream As New FileStream(strPath, FileMode.Open, FileAccess.Read)
            Using BReader As New BinaryReader(FStream)
              ' Reads the whole file; the Long length is converted to Integer for ReadBytes.
              Dim InpByteArr As Byte() = BReader.ReadBytes(BReader.BaseStream.Length())
              ' DecryptStringFromBytes shows its own message and returns "" on failure, which
              ' LicenseManager then reports as an invalid key.
              KeyProc = DecryptStringFromBytes(InpByteArr, AES.Key, AES.IV)
            End Using
            FStream.Close()
          End Using
        Else
          KeyProc = "file@missing"  'possible values: first activation or incorrect license key (any), invalid trial license key, other (than the master key)
        End If
      End Using
      Return KeyProc
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Encrypts strKey with the same machine-derived key and IV as GetKey and writes the bytes to
  ''' strPath, replacing the file. Returns True only after the bytes were written. An empty key or a
  ''' failed encryption returns False without opening the file.
  ''' </summary>
  Public Function WriteKey(ByVal strPath As String, ByVal strKey As String) As Boolean 'license key saved in a cache file
    'the key (string) is encrypted and written in the cache file
    Try
      Dim bWriteKey As Boolean = False
      Dim bSecurity As Byte()
      Using AES As New RijndaelManaged()
        Dim strProcessorID = GetProcessorID()
        Dim strBaseBoard = GetBaseBoard()
        Dim strKeyPartInp As String = BuildReasonableKeys(strProcessorID, strBaseBoard)
        Dim strKeyPartOut As String = BuildReasonableKeys(strBaseBoard, strProcessorID)

        AES.Key = System.Text.Encoding.ASCII.GetBytes(strKeyPartInp)
        AES.IV = System.Text.Encoding.ASCII.GetBytes(strKeyPartOut)
        bSecurity = EncryptStringToBytes(strKey, AES.Key, AES.IV)
      End Using
      'write the string (data) to a stream
      If bSecurity IsNot Nothing Then
        ' FileMode.Create truncates an existing file, so a shorter record leaves no old bytes
        ' behind.
        Using sFstream As New FileStream(strPath, FileMode.Create, FileAccess.Write)
          Using sWriter As New BinaryWriter(sFstream)
            sWriter.Seek(0, SeekOrigin.Begin)
            For Each bByte As Byte In bSecurity
              sWriter.BaseStream.WriteByte(bByte)
            Next
          End Using
          ' Set only after the inner Using has disposed the writer, which flushes the bytes to the
          ' stream.
          bWriteKey = True
          sFstream.Close()
        End Using
      End If
      Return bWriteKey
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return False
    End Try
  End Function

  'encrypt string to bytes - for writing the data in a file
  Private Function EncryptStringToBytes(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()
    ' Check arguments. 
    Try
      ' An empty string is rejected as well, so WriteKey returns False instead of writing an empty
      ' record.
      If plainText Is Nothing OrElse plainText.Length <= 0 Then
        Throw New ArgumentNullException("plainText")
      End If
      If Key Is Nothing OrElse Key.Length <= 0 Then
        Throw New ArgumentNullException("Key")
      End If
      If IV Is Nothing OrElse IV.Length <= 0 Then
        Throw New ArgumentNullException("Key")
      End If
      Dim encrypted() As Byte
      ' Create an RijndaelManaged object 
      ' with the specified key and IV. 
      Using rijAlg As New RijndaelManaged()
        rijAlg.Key = Key
        rijAlg.IV = IV

        ' Create an encryptor to perform the stream transform. 
        Dim encryptor As ICryptoTransform = rijAlg.CreateEncryptor(rijAlg.Key, rijAlg.IV)

        ' Create the streams used for encryption. 
        Using msEncrypt As New MemoryStream()
          Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
            ' The StreamWriter must be disposed before the buffer is read. Closing it closes the
            ' CryptoStream, which writes the final padded block.
            Using swEncrypt As New StreamWriter(csEncrypt)
              'Write all data to the stream.
              swEncrypt.Write(plainText)
            End Using
            ' Taken only after the writer is closed, so the array holds the complete ciphertext
            ' including the last block.
            encrypted = msEncrypt.ToArray()
          End Using
        End Using
      End Using

      ' Return the encrypted bytes from the memory stream. 
      Return encrypted
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return Nothing
    End Try
  End Function

  'Decrypt reading - encrypted text as an input ( byte to string ) - for reading the encrypted stored data
  Private Function DecryptStringFromBytes(ByVal cipherText() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
    ' Reverses EncryptStringToBytes with the given key and IV. A wrong key can surface as a
    ' padding exception, which is caught and turned into "".
    Try
      ' Check arguments. 
      If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
        Throw New ArgumentNullException("cipherText")
      End If
      If Key Is Nothing OrElse Key.Length <= 0 Then
        Throw New ArgumentNullException("Key")
      End If
      If IV Is Nothing OrElse IV.Length <= 0 Then
        Throw New ArgumentNullException("Key")
      End If
      ' Declare the string used to hold 
      ' the decrypted text. 
      Dim plaintext As String = Nothing
      ' Create an RijndaelManaged object 
      ' with the specified key and IV. 
      Using rijAlg As New RijndaelManaged()
        rijAlg.Key = Key
        rijAlg.IV = IV

        ' Create a decrytor to perform the stream transform. 
        Dim decryptor As ICryptoTransform = rijAlg.CreateDecryptor(rijAlg.Key, rijAlg.IV)

        ' Create the streams used for decryption. 
        Using msDecrypt As New MemoryStream(cipherText)
          Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            Using srDecrypt As New StreamReader(csDecrypt)
              ' Read the decrypted bytes from the decrypting stream 
              ' and place them in a string.
              plaintext = srDecrypt.ReadToEnd()
            End Using
          End Using
        End Using
      End Using

      ' Nothing is returned if no data was read; every exception instead ends in the Catch with
      ' "".
      Return plaintext
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function

#Region "GetProcessorID"
  ''' <summary>
  ''' Queries WMI Win32_Processor and joins the ProcessorId of each processor with ", ". One
  ''' processor entry gives a single ID and two give "id1, id2". Shows a message and returns "" when
  ''' WMI cannot be reached.
  ''' </summary>
  Private Function GetProcessorID() As String
    Try
      Dim strComputer As String
      Dim objWMIService As Object
      strComputer = "."
      ' "." names the local computer in the WMI moniker, and the impersonation level lets the
      ' query run with the caller's identity.
      objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
      Dim objItems As Object = objWMIService.ExecQuery("Select * from Win32_Processor")
      Dim objItem As Object
      Dim ProcessorID As String = ""
      For Each objItem In objItems
        ProcessorID = ProcessorID & ", " & objItem.ProcessorId
      Next
      'remove the leading comma and space
      If ProcessorID.Length > 0 Then
        ' Every ID was prefixed with ", ", so the first two characters are removed.
        ProcessorID = ProcessorID.Substring(2)
      End If
      objWMIService = Nothing
      objItems = Nothing
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ProcessorID
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function

#End Region 'GetProcessorID

#Region "GetBaseBoard"
  ''' <summary>
  ''' Follows the same pattern as GetProcessorID, collecting the SerialNumber of each
  ''' Win32_BaseBoard instance.
  ''' </summary>
  Private Function GetBaseBoard() As String
    Try
      Dim objWMIService As Object
      Dim objItems As Object
      Dim objItem As Object
      Dim strBaseBoard As String = ""
      objWMIService = GetObject("WinMgmts:")
      Dim Baseboard As String = ""
      objItems = objWMIService.InstancesOf("Win32_BaseBoard")
      For Each objItem In objItems
        Baseboard &= ", " & objItem.SerialNumber
      Next
      'the same modification as at the fn of getprocessorid (objItems loop)
      If Baseboard.Length > 0 Then
        Baseboard = Baseboard.Substring(2)
      End If
      objWMIService = Nothing
      objItems = Nothing
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return Baseboard
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function

#End Region 'GetBaseBoard

#Region "Combine key parts"
  ''' <summary>
  ''' Turns two machine strings into one 16-character text used as the AES key or IV. When both
  ''' contain a comma (several IDs), only the characters from index 1 up to the first comma are
  ''' used. A first part shorter than 16 is extended with whole copies of the second, and anything
  ''' longer than 16 is cut to 16 characters starting at index 1. Returns "" unless both inputs are
  ''' longer than 2 characters.
  ''' </summary>
  Private Function BuildReasonableKeys(ByVal strFirst As String, ByVal strSecond As String) As String
    'String combination - add additional letters of the second string till 16 symbols string lenght
    Try
      Dim intLngFirstLine As Integer = 0
      Dim intLngSecondLine As Integer = 0
      Dim strFirstLine As String = ""
      Dim strSecondLine As String = ""
      If strFirst.Length > 2 AndAlso strSecond.Length > 2 Then
        intLngFirstLine = strFirst.IndexOf(",")
        intLngSecondLine = strSecond.IndexOf(",")
        If intLngFirstLine > 0 AndAlso intLngSecondLine > 0 Then
          ' Substring starts at index 1, so the first character of each ID is dropped. For "ABCD,
          ' EFGH" the comma is at 4 and the result is "BCD".
          strFirstLine = strFirst.Substring(1, intLngFirstLine - 1)
          strSecondLine = strSecond.Substring(1, intLngSecondLine - 1)
        Else
          strFirstLine = strFirst
          strSecondLine = strSecond
        End If
        Dim intPartBalanceDiff As Integer = 0
        Dim Divident As Single = 0
        If strFirstLine.Length < 16 Then
          intPartBalanceDiff = 16 - strFirstLine.Length
          ' Works out how many whole copies of the second part are needed to reach 16. Example:
          ' two 10-character parts give 6 / 10 = 0.6, rounded up to 1 copy, for 20 characters.
          Divident = intPartBalanceDiff / strSecondLine.Length
          Divident = Int(Math.Ceiling(Divident))
          For i As Single = 1 To Divident
            strFirstLine += strSecondLine
          Next i
        End If
        ' Continuing the example, Substring(1, 16) keeps characters 1 to 16 of the 20 and drops
        ' the first one. A first part of exactly 16 characters is returned unchanged.
        If strFirstLine.Length > 16 Then  'no need of else, since Divident can be zero if left and right parts match
          strFirstLine = strFirstLine.Substring(1, 16)
        End If
        Return strFirstLine
      Else
        Return ""
      End If
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return ""
    End Try
  End Function

#End Region

#End Region 'Reading/Writing License Key

  ''' <summary>
  ''' Builds the period entries "YYYY-MM-DD." for a record, with month and day padded to two digits
  ''' and each entry ending in the unused mark ".". Type 5 gives numBuckets consecutive days
  ''' starting at the initial date; type 6 gives numBuckets + 1 dates one month apart. Non-numeric
  ''' arguments return Nothing, and any other type returns a one-slot array whose entry is unset.
  ''' </summary>
  Private Function GetTimePeriod(ByVal bucketType As Object, ByVal iniYear As Object, ByVal iniVar As Object, ByVal iniDay As Object, ByVal numBuckets As Object) As Object
    Dim arrdtPeriod As String()
    ReDim Preserve arrdtPeriod(0 To 0)
    Dim dtInitial As New Date
    Dim strCurrDay As String
    Dim strCurrMonth As String
    Dim firstBucketOfCycle As Boolean
    Try
      Select Case bucketType
        Case 5  'Daily# bucket
          If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(iniDay) And IsNumeric(numBuckets) Then
            dtInitial = DateSerial(iniYear, iniVar, iniDay)
            firstBucketOfCycle = True
          Else
            Return Nothing
          End If
          ' Runs from 1 to numBuckets, so 15 gives 15 daily entries.
          For idx = 1 To numBuckets
            If firstBucketOfCycle Then
              If dtInitial.Month > 9 Then
                strCurrMonth = dtInitial.Month
              Else
                strCurrMonth = "0" & dtInitial.Month
              End If
              If dtInitial.Day > 9 Then
                strCurrDay = dtInitial.Day
              Else
                strCurrDay = "0" & dtInitial.Day
              End If
              arrdtPeriod(0) = dtInitial.Year & "-" & strCurrMonth & "-" & strCurrDay & "."
              firstBucketOfCycle = False
            Else
              ReDim Preserve arrdtPeriod(0 To UBound(arrdtPeriod) + 1)
              ' Each day is added to the previous entry's date, so month and year boundaries roll
              ' over correctly.
              dtInitial = DateAdd(DateInterval.Day, 1, dtInitial)
              If dtInitial.Month > 9 Then
                strCurrMonth = dtInitial.Month
              Else
                strCurrMonth = "0" & dtInitial.Month
              End If
              If dtInitial.Day > 9 Then
                strCurrDay = dtInitial.Day
              Else
                strCurrDay = "0" & dtInitial.Day
              End If
              arrdtPeriod(UBound(arrdtPeriod)) = dtInitial.Year & "-" & strCurrMonth & "-" & strCurrDay & "."
            End If
          Next idx
          Return arrdtPeriod
        Case 6  'Monmthly #bucket
          If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(iniDay) And IsNumeric(numBuckets) Then
            dtInitial = DateSerial(iniYear, iniVar, iniDay)
            firstBucketOfCycle = True
          Else
            Return Nothing
          End If
          ' Starts at 0, which produces one entry more than numBuckets: 12 gives 13, the start
          ' plus 12 monthly steps.
          For idx = 0 To numBuckets
            If firstBucketOfCycle Then
              If dtInitial.Month > 9 Then
                strCurrMonth = dtInitial.Month
              Else
                strCurrMonth = "0" & dtInitial.Month
              End If
              If dtInitial.Day > 9 Then
                strCurrDay = dtInitial.Day
              Else
                strCurrDay = "0" & dtInitial.Day
              End If
              arrdtPeriod(0) = dtInitial.Year & "-" & strCurrMonth & "-" & strCurrDay & "."
              firstBucketOfCycle = False
            Else
              ReDim Preserve arrdtPeriod(0 To UBound(arrdtPeriod) + 1)
              ' Adding a month clamps to the last day of a shorter month, and later entries keep
              ' the clamped day. For example, a start on day 31 followed by a 30-day month
              ' continues on day 30.
              dtInitial = DateAdd(DateInterval.Month, 1, dtInitial)
              If dtInitial.Month > 9 Then
                strCurrMonth = dtInitial.Month
              Else
                strCurrMonth = "0" & dtInitial.Month
              End If
              If dtInitial.Day > 9 Then
                strCurrDay = dtInitial.Day
              Else
                strCurrDay = "0" & dtInitial.Day
              End If
              arrdtPeriod(UBound(arrdtPeriod)) = dtInitial.Year & "-" & strCurrMonth & "-" & strCurrDay & "."
            End If
          Next idx
          Return arrdtPeriod
      End Select
      ' Reached only for bucket types other than 5 and 6.
      Return arrdtPeriod
    Catch ex As System.Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
      GC.Collect()
      GC.WaitForPendingFinalizers()
      Return Nothing
    End Try
  End Function


End Class
