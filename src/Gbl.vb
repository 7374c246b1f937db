Imports System.DirectoryServices.AccountManagement
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.IO
Imports System.Configuration
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Entity.Core
Imports log4net
Imports SSPR.DB
Imports SSPR.Resources

Partial Public Class Gbl

    ''' <summary>
    ''' Fixed names for the database share, the default and empty database files, and a key path and
    ''' value name for the database server; both key paths begin with a backslash.
    ''' </summary>
    Public Const DBShareName As String =    "JalremexSSPRDB$"
    Public Const dfltDBFileName As String = "JalremexSSPR.mdf"
    Public Const RegKeySSPR As String =     "\Jalremex AG\SSPR"
    Public Const RegValdbServer As String = "dbServer"
    Public Const EmptyDBFileName As String = "JalremexSSPREmptyDB.mdf"

    ''' <summary>
    ''' SOFTWARE\Wow6432Node is the Windows registry branch where 32-bit programs' entries appear on
    ''' 64-bit systems; the value names after it are plain value names with no path.
    ''' </summary>
    Public Const RegKeyAddlInst As String = "\Jalremex AG\SSPR\Additional Instances"
    Public Const RegKeyWow As String =      "SOFTWARE\Wow6432Node"
    Public Const RegValdbInitCat As String =     "dbInitialCatalog"
    Public Const RegValWebsite As String =  "Website"
    Public Const RegValCentSrvName As String =   "CentralServiceName"

    ''' <summary>
    ''' Shared defaults for the catalog and central service name. As shared fields, one value serves
    ''' every request in the application domain, and any assignment changes it for all of them.
    ''' </summary>
    Public Shared dbInitCat As String = "JalremexSSPR"
    Public Shared centSrvcName As String = "SSPRCentralService"

    ''' <summary>
    ''' Both start as Nothing. FixConnString fills DB1EConnectionString, and every database method
    ''' in this class opens its Database1Entities with it, so it must be set before any of them
    ''' runs.
    ''' </summary>
    Public Shared dbServer As String
    Public Shared DB1EConnectionString As String
    ''' <summary>Additional Instances</summary>
    Public Shared AIs As New List(Of AddlInstnc)
    Public Shared Instance As AddlInstnc
    Public Shared InstanceIdx As Integer
    Public Shared DfltInstance As AddlInstnc

    Public Shared rand As New Random
    ''' <summary>
    ''' RegenameFile raises it atomically and appends it after the seconds-resolution timestamp. It
    ''' only grows for the life of the application domain.
    ''' </summary>
    Public Shared iCounter As Long    'added this to handle multiple moves to save with different file names

    ''' <summary>
    ''' The logger is named after Gbl itself, the declaring type of the member running this
    ''' initializer. Several methods below log through mLog4.Log4 instead, so their lines appear
    ''' under that logger's name.
    ''' </summary>
    Public Shared ReadOnly Log4 As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Bit flags, so values combine with Or; Hints is the lowest bit.
    ''' </summary>
    <Flags>
    Protected Friend Enum SSPR_Instr2_Flags
        Hints = &H1
    End Enum

    ''' <summary>
    ''' A one-element array holding a tab. GetSessFailedTimes joins the timestamps it logs with its
    ''' first element.
    ''' </summary>
    Public Shared ReadOnly UserDataSepChr As String() = {vbTab}

    Public Const SSPR_EventLog As String = "JalremexAG"
    Public Shared SSPR_EventSource As String = "SSPRWeb"
    ''' <summary>
    ''' AuthenticateUser writes this marker into its emailMain output when the directory server
    ''' cannot be reached. Both an outage and a wrong password return False, so callers need the
    ''' marker to tell them apart.
    ''' </summary>
    Public Const ServerDown As String = "@@@ServerDown@@@"

    '****   don't forget to update content in Image_Header_secured.html for version display
    Public Shared Version As String = _Global.Gbl001s
    Protected Friend Shared ReadOnly SSPR_Instr2s As String() = {_Global.Gbl007s,
                                                                 _Global.Gbl006s}

    ''' <summary>
    ''' Four entries, with index 0 empty, so a zero index yields no alert text.
    ''' </summary>
    Protected Friend Shared ReadOnly SSPR_Mail_Accnt_Alert As String() = {String.Empty,
                                                                          _Global.Gbl015f,
                                                                          _Global.Gbl016f,
                                                                          _Global.Gbl017f}
    ''' <summary>
    ''' Steps of the reset flow are 0 to 6, error states 100 to 115 and setup states 1000 to 1004.
    ''' Each band sets its first value explicitly, and later members count up by one. ImpropSeq
    ''' casts a stored integer to this type, and an integer with no member prints as its number.
    ''' </summary>
    Public Enum SessionStates
        Created                 '       0 Initial State
        Reset                   '       1 Reset password requested
        SecurityQuestion        '       2 Userid verified exists, Email verified unique
        SecurityQuestionsPassed '       3 At least one security question answered correctly
        NewPassword             '       4 Password correctly reset but not entered
        PasswordUpdated         '       5 New password saved in the datastore
        AccountUnlocked         '       6 Done

        ErrorPage = 100         '       ***   error cases to far ***
        NotEnrolled             '     101
        PageNotFound            '     102
        TooFewQs                '     103
        ImproperSequence        '     104
        LockoutSessReset        '     105
        LockoutSessSetup        '     106
        LockoutUserReset        '     107
        LockoutUserSetup        '     108
        SessionExpired          '     109
        Unavailable             '     110
        HttpsRequired           '     111
        ResetLogout             '     112
        UserDisabled            '     113
        LicenseExpired          '     114
        LicenseExceeded         '     115

        SetupLogin = 1000       '    1000 Not currently used
        SetupLogin1             '    1001 Use password to create initial session
        SetupLogin2             '    1002 Must give user id
        Setup                   '    1003
        SetupLogout             '    1004
    End Enum

    ''' <summary>
    ''' '|' separates the encoded timestamps that Times2String writes and String2Times splits.
    ''' </summary>
    Protected Friend Shared ReadOnly ValSepChr As Char() = {"|"c}
    Protected Friend Shared ReadOnly PageSepChr As Char() = {"/"c}

    Protected Friend Const SSPR_Message_Account_Unlocked As String = "Message_Account-Unlocked_secured.html"
    Protected Friend Const SSPR_Message_Https_Required As String = "Message_Https-Required_secured.html"
    Protected Friend Const SSPR_Message_Improper_Sequence As String = "Message_Improper-Sequence_secured.html"
    Protected Friend Const SSPR_Message_LicenseExceeded As String = "Message_License-Exceeded_secured.html"
    Protected Friend Const SSPR_Message_LicenseExpired As String = "Message_License-Expired_secured.html"
    Protected Friend Const SSPR_Message_Lockout_Session_Reset As String = "Message_Lockout-Session-Reset_secured.html"
    Protected Friend Const SSPR_Message_Lockout_Session_Setup As String = "Message_Lockout-Session-Setup_secured.html"
    Protected Friend Const SSPR_Message_Lockout_User_Reset As String = "Message_Lockout-User-Reset_secured.html"
    Protected Friend Const SSPR_Message_Lockout_User_Setup As String = "Message_Lockout-User-Setup_secured.html"
    Protected Friend Const SSPR_Message_New_Password As String = "Message_New-Password_secured.html"
    Protected Friend Const SSPR_Message_Not_Enrolled As String = "Message_Not-Enrolled_secured.html"
    Protected Friend Const SSPR_Message_Password_Updated As String = "Message_Password-Updated_secured.html"
    Protected Friend Const SSPR_Message_Reset_Expired As String = "Message_Reset_Expired_secured.html"
    Protected Friend Const SSPR_Message_Reset_Password As String = "Message_Reset-Password_secured.html"
    Protected Friend Const SSPR_Message_Security_Question As String = "Message_Security-Question_secured.html"
    Protected Friend Const SSPR_Message_Setup_Login1 As String = "Message_Setup-Login1_secured.html"
    Protected Friend Const SSPR_Message_Session_Expired As String = "Message_Session_Expired_secured.html"
    Protected Friend Const SSPR_Message_Setup_Login2 As String = "Message_Setup-Login2_secured.html"
    Protected Friend Const SSPR_Message_Setup_Logout As String = "Message_Setup-Logout_secured.html"
    Protected Friend Const SSPR_Message_Setup As String = "Message_Setup_secured.html"
    Protected Friend Const SSPR_Message_Too_Few_Qs As String = "Message_Too-Few-Qs_secured.html"
    Protected Friend Const SSPR_Message_Unavailable As String = "Message_Unavailable_secured.html"
    Protected Friend Const SSPR_Message_UserDisabled As String = "Message_User-Disabled_secured.html"

    Protected Friend Const SSPR_MP_Header As String = "MasterPage_Header_secured.html"
    Protected Friend Const SSPR_MP_Footer As String = "MasterPage_Footer_secured.html"

    ''' <summary>
    ''' Format strings with one slot: String.Format(SSPR_MPHdrImgFmt, 3) gives MPHdrImg3_secured.
    ''' </summary>
    Public Const SSPR_MPHdrImgFmt As String = "MPHdrImg{0}_secured"
    Public Const SSPR_MPFtrImgFmt As String = "MPFtrImg{0}_secured"

    ''' <summary>
    ''' Each array is declared with upper bound 9, so it holds ten MPImgInfo structures at indexes 0
    ''' to 9, with every field Nothing until it is filled.
    ''' </summary>
    Public Shared SSPR_MPFtrs(9) As MPImgInfo
    Public Shared SSPR_MPHdrs(9) As MPImgInfo

    ''' <summary>
    ''' Cache of user records shared by every request. Lookups and additions below lock on the list
    ''' object itself, and TrashURfromCache is the only place here that removes an entry.
    ''' </summary>
    Public Shared URs As New List(Of UserRec)

    ''' <summary>held while Crypto.k1 and k2 are filled, used and zeroed, which requests do at once</summary>
    Private Shared ReadOnly CryptoKeysLock As New Object

    Private Shared CIFsLockTaken As Integer
    Private Shared SsprStopWatch As New Stopwatch

    Public Const SUAEID_ResetButtonClick As String = "ResetButton-Click_Lockout_Email"
    Public Const SUAEID_SetupLoad As String = "Setup-Load_Lockout_Email"
    Public Const SUAEID_SQ_Shown As String = "SecurityQuestion_Shown_Email"
    Public Const SUAEID_SQ_Pass As String = "SecurityQuestion_Pass_Email"
    Public Const SUAEID_SQ_Fail As String = "SecurityQuestion_Fail_Email"
    Public Const SUAEID_SQ_ValAns As String = "SecurityQuestion_ValAns_Email"
    Public Const SUAEID_SQLoadSessRepeat_Lockout As String = "SQ-Load_Session_RepeatLockout_Email"
    Public Const SUAEID_SQLoadSess_Lockout As String = "SQ-Load_Session_Lockout_Email"
    Public Const SUAEID_SQLockUserOut As String = "SQ-LockUserOut_Email"
    Public Const SUAEID_SL2LoadRepeat_Lockout As String = "SetupLogin2-Load_RepeatLockout_Email"
    Public Const SUAEID_SL2Load_Lockout As String = "SetupLogin2-Load_Lockout_Email"
    Public Const SUAEID_SL1Login As String = "SetupLogin1-ButtonClick_Email"
    Public Const SUAEID_SL2ButtonClick_Lockout As String = "SetupLogin2-ButtonClick_Lockout_Email"
    Public Const SUAEID_SL2ButtonClick_RepeatLockout As String = "SetupLogin2-ButtonClick_RepeatLockout_Email"
    Public Const SUAEID_NP_AccountUnlocked As String = "NewPassword-AccountUnlocked_Email"
    Public Const SUAEID_NP_Password_Changed_Email As String = "NewPassword-PasswordChanged_Email"
    Public Const SUAEID_SU_QDel_Email As String = "Setup-SQDeleted_Email"
    Public Const SUAEID_SU_PQAdd_Email As String = "Setup-PreparedQuestionAdded_Email"
    Public Const SUAEID_SU_OQAdd_Email As String = "Setup-OwnQuestionAdded_Email"
    Public Const SUAEID_SU_EMAddlChanged As String = "Setup-UpdateEmail_Email"
    Public Const SUAEID_SL2_LoginFail As String = "SetupLogin2-LoginFail_Email"


    ''' <summary>
    ''' Splits the settings rows into two stores. Rows named Email=&lt;prefix&gt;_&lt;suffix&gt; are
    ''' grouped by prefix into 30-slot arrays in AppConfig.EmailStrDict, and all other rows fill
    ''' AppConfig.EmailStrings in arrival order. The greedy first group takes everything up to the
    ''' last underscore, so Email=Reset_Subj_2 is grouped under Reset_Subj. Returns an empty string
    ''' on success, otherwise the logged error text; no exception leaves the method.
    ''' </summary>
    Protected Friend Shared Function GetSettingsEmails(ByVal DB1Ents As Database1Entities) As String
        mLog4.Log4.Debug("At GetSettingsEmails")
        Dim rtn As String = String.Empty

        Try
            ' Rows are used in the order the stored procedure returns them. A group stays together
            ' only if the rows of one prefix arrive one after another.
            Dim oor As Objects.ObjectResult(Of udpGetEmailSettings_Result) = DB1Ents.udpGetEmailSettings()

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim k As Integer = 0
            Dim nam As String = String.Empty
            ' Values in a group fill slots 0, 1, 2 and so on by arrival order, not by the suffix
            ' after the underscore. A 31st row in one group indexes past slot 29 and throws, and
            ' the Catch turns that into the returned message.
            Dim emls(29) As String          '    allow up to 30 reminders
            For Each res As udpGetEmailSettings_Result In oor
                Dim m As MatchCollection = Regex.Matches(res.Name, "^Email=(.+)_(.+)$")
                If m.Count > 0 Then
                    '    we have an email string
                    Dim mm As Match = m(0)
                    Dim t As String = mm.Groups(1).Value
                    ' If a prefix shows up again after a different prefix, Dictionary.Add gets its
                    ' key a second time and throws. That ends the load through the Catch.
                    If nam <> t Then
                        '    chg from one type of string to another
                        If Not String.IsNullOrWhiteSpace(nam) Then
                            AppConfig.EmailStrDict.Add(nam, emls)
                            ' A new array is needed because the dictionary keeps a reference to
                            ' the one just added; reusing it would overwrite that group's values.
                            emls = New String(29) {}
                        End If
                        nam = t
                        k = 0
                    End If
                    emls(k) = res.Value
                    k += 1
                Else
                    '    we have an non-email setting
                    AppConfig.EmailStrings(j) = res.Value
                    j += 1
                End If
                i += 1
            Next
            ' The last group is still only in emls when the loop ends, so it is stored here. With
            ' no email rows at all, nam stays empty and nothing is added.
            If Not String.IsNullOrWhiteSpace(nam) Then
                AppConfig.EmailStrDict.Add(nam, emls)
            End If
            '    even though AppConfig will only subscript to EmailStrings(j) where j<NumNonEmailStrings
            '    nonetheless, just in case there's a problem and more other strings are found in the DB
            '    than we can handle,stop now with a nasty message
            Dim k0 As Integer = i Mod AppConfig.EmailStrings.Count
            If k0 <> 0 Then
                Dim nn As Integer = i + k0
                Throw New ApplicationException(String.Format("GetSettingsEmails count expected={0} actual={1}", nn.ToString, i.ToString))
            End If
        Catch ex As Exception
            rtn = String.Format("GetSettingsEmails Exception:{0}{1}", vbCrLf, ex.ToString)
            mLog4.Log4.Error(rtn)
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' count the users that are not disabled into AppConfig.LicDBCnt
    ''' </summary>
    Protected Friend Shared Sub GetDBEnabledUsers(ByVal DB1Ents As Database1Entities)
        ' Entity Framework turns this predicate into a COUNT query, so only the number comes back,
        ' not the user rows.
        AppConfig.LicDBCnt = DB1Ents.Users.Count(Function(u As User) Not u.Disabled)
        Log4.Debug("GetDBEnabledUsers LicDBCnt=" & AppConfig.LicDBCnt.ToString)
    End Sub

    ''' <summary>
    ''' Loads the record through UserRecGetByID, which also caches it and registers SessID. It then
    ''' renames the user in the database, and copies the new name into the record only when the
    ''' procedure reports status 0. A database failure or non-zero status is logged at Info, and the
    ''' record is still returned with its old name. Nothing comes back only when the user cannot be
    ''' found; UID 0 throws to the caller.
    ''' </summary>
    Protected Friend Shared Function UserRecUpdateName(UID As Integer, UNam As String, ADEmail As String, SessID As String) As UserRec
        Log4.Debug(String.Format("At UserRecUpdateName with:{0}UID {1} UNam {2}{0}SessID {3}", vbCrLf, UID, UNam, SessID))
        Dim fromCache As Boolean
        Dim rtn As UserRec = Nothing

        If UID <> 0 Then
            rtn = UserRecGetByID(UID, SessID, fromCache)
        Else
            Throw New ApplicationException("UserRecUpdateName called with UID 0")
        End If
        If rtn IsNot Nothing Then
            Using DB1Ents As New Database1Entities(DB1EConnectionString)
                Try
                    Log4.Debug("Doing DB udpUserIDUpdateName")
                    Dim oor As Objects.ObjectResult(Of udpUserIDUpdateName_Result) = DB1Ents.udpUserIDUpdateName(UID, UNam, ADEmail)
                    ' Single throws unless the procedure returns exactly one row. That exception
                    ' is caught below, like a bad status.
                    Dim uidur As udpUserIDUpdateName_Result = oor.Single
                    If uidur.RetStsValue = 0 Then
                        rtn.Name = UNam
                    Else
                        Throw New ApplicationException("UserRecUpdateName bad status " & uidur.RetStsValue.ToString)
                    End If

                Catch ex As Exception
                    Log4.Info(String.Format("UserRecUpdateName: DB error for userID {0} name: ""{1}""", UID, UNam), ex)
                End Try
                ' UserRecGetByID has already cached the record.
                SyncLock URs
                    ' The record may have been dropped by TrashURfromCache since it was loaded, so
                    ' it is put back before the session is registered.
                    If Not URs.Contains(rtn) Then URs.Add(rtn)
                End SyncLock
            End Using
            ' UserRecGetByID normally has added SessID already, so this scan usually finds it. The
            ' check keeps each session ID listed once per record.
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Removes the first cached record with this user ID, so the next lookup reloads it from the
    ''' database. ID 0 is ignored, and an ID not in the cache changes nothing.
    ''' </summary>
    Protected Friend Shared Sub TrashURfromCache(uid As Integer)
        If uid <> 0 Then
            Dim i As Integer = 0
            SyncLock URs
                For Each ur As UserRec In URs
                    If ur.UserID = uid Then
                        ' i tracks the position of the current element, so RemoveAt deletes it.
                        ' Leaving the loop at once is required, because continuing a For Each
                        ' after the list changes throws InvalidOperationException.
                        URs.RemoveAt(i)
                        mLog4.Log4.Debug("TrashURfromCache removed UserRec " & uid.ToString & vbCrLf & vbCrLf)
                        Exit For
                    End If
                    i += 1
                Next
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Get a UserRec object out of the database after getting or adding it based only on user name and domain
    ''' State is NOT updated in this routine.
    ''' </summary>
    ''' <param name="DNam">name of domain of ur</param>
    ''' <param name="UNam">name of ur</param>
    ''' <param name="ADEmail">e-mail address (prim) of ur</param>
    ''' <returns>ur if found or new ur</returns>
    ''' <remarks>if DB access fails,returns nothing.</remarks>
    Protected Friend Shared Function UserRecGetOrAdd(ByVal UID As Integer, ByVal DNam As String, UNam As String, ADEmail As String, EmailAddl As String, SessID As String) As UserRec
        Dim fromCache As Boolean
        ' ADSent exists only for the log line. A Nothing ADEmail is logged as this marker text,
        ' while the procedure receives an empty string.
        Dim ADSent As String = "ADEmail_Nothing_updated_to_StringEmpty"

        If ADEmail IsNot Nothing Then
            ADSent = ADEmail
        Else
            ADEmail = String.Empty
        End If
        Log4.Debug(String.Format("At UserRecGetOrAdd with:{0}UID {1} DNam {2} UNam {3}{0}ADEmail {4}{0}EmailAddl {5}{0}SessID {6}", vbCrLf, UID, DNam, UNam, ADSent, EmailAddl, SessID))
        Dim rtn As UserRec = Nothing

        ' A non-zero UID that matches no user in the cache or the database leaves rtn Nothing, and
        ' the code falls through to the get-or-add call by name.
        If UID <> 0 Then
            rtn = UserRecGetByID(UID, SessID, fromCache)
        Else
            '    we don't have a userID
            SyncLock URs
                For Each ur As UserRec In URs
                    ' Matching ignores case under the current culture, so a cached record for ann
                    ' on DOM1 is found for ANN on dom1.
                    If StringComparer.CurrentCultureIgnoreCase.Equals(ur.Name, UNam) AndAlso
                        StringComparer.CurrentCultureIgnoreCase.Equals(ur.Domain, DNam) Then
                        ' people that match
                        rtn = ur
                        UID = ur.UserID
                        Exit For
                    End If
                Next
            End SyncLock
        End If
        If rtn Is Nothing Then
            '    no UID so query DB
            Using DB1Ents As New Database1Entities(DB1EConnectionString)

                Try
                    Dim retID As udpUserIDGetOrAdd_Result
                    Log4.Debug("Doing DB udpUserIDGetOrAdd")
                    Dim oor As Objects.ObjectResult(Of udpUserIDGetOrAdd_Result) = DB1Ents.udpUserIDGetOrAdd(UNam, DNam, ADEmail, EmailAddl)

                    '
                    '   ur(User) return object
                    '

                    For Each retID In oor
                        ' Only the first row with status 0 and a non-zero ID becomes the record;
                        ' Exit For ignores any later rows. If no row qualifies, rtn stays Nothing.
                        If retID.RetStsValue = 0 Then
                            If retID.RetID <> 0 Then
                                UID = retID.RetID
                                ' A null lockout time from the database leaves the Date at its
                                ' default, DateTime.MinValue, not Nothing.
                                Dim LockoutTimeReset As DateTime
                                If retID.RetLockoutTimeReset.HasValue Then
                                    LockoutTimeReset = retID.RetLockoutTimeReset.Value
                                End If
                                If IsDate(LockoutTimeReset) Then
                                    Log4.Debug("retLockoutTimeReset=" & LockoutTimeReset.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeReset is not a Date")
                                End If
                                Dim LockoutTimeSetup As DateTime
                                If retID.RetLockoutTimeSetup.HasValue Then
                                    LockoutTimeSetup = retID.RetLockoutTimeSetup.Value
                                End If
                                If IsDate(LockoutTimeSetup) Then
                                    Log4.Debug("RetLockoutTimeSetup=" & LockoutTimeSetup.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeSetup is not a Date")
                                End If

                                rtn = New UserRec(UID,
                                                  retID.RetDomID,
                                                  DNam,
                                                  UNam,
                                                  retID.RetEmailMain,
                                                  retID.RetEmailAddl,
                                                  LockoutTimeReset,
                                                  LockoutTimeSetup)
                                Exit For
                            End If
                        End If
                    Next

                Catch ex As Exception
                    Log4.Info(String.Format("UserRecGetOrAdd: Unable to retrieve/create DB record for user ""{0}"" on domain ""{1}""", UNam, DNam), ex)
                End Try
                ' GetUQsFromDB runs outside the Try. A failure while loading or decrypting
                ' questions therefore propagates to the caller, and the record is neither cached
                ' nor returned.
                If rtn IsNot Nothing Then
                    GetUQsFromDB(DB1Ents, rtn)
                    SyncLock URs
                        URs.Add(rtn)
                    End SyncLock
                End If
            End Using
        End If

        If rtn IsNot Nothing Then
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Get a UserRec object out of the database after getting or adding it based only on user name and domain
    ''' State is NOT updated in this routine.
    ''' </summary>
    ''' <param name="DNam">name of domain of ur</param>
    ''' <param name="UNam">name of ur</param>
    ''' <param name="ADEmail">e-mail address (prim) of ur</param>
    ''' <returns>ur if found or new ur</returns>
    ''' <remarks>if DB access fails,returns nothing.</remarks>
    Protected Friend Shared Function UserRecGetOrAddNoEmail(ByVal UID As Integer, ByVal DNam As String, UNam As String, ADEmail As String, refnum As Integer, SessID As String, ipAddr As String) As UserRec
        ' The format arguments are numbered out of order: SessID is {5} and ipAddr is {6}, so the
        ' log text shows them in a different order from the argument list.
        Log4.Debug(String.Format("At UserRecGetOrAddNoEmail with:{0}UID={1} DNam={2} UNam={3}{0} refnum={4} ipAddr={6}{0}SessID={5}", vbCrLf, UID, DNam, UNam, refnum, SessID, ipAddr))
        Dim fromCache As Boolean
        Dim rtn As UserRec = Nothing

        If UID <> 0 Then
            rtn = UserRecGetByID(UID, SessID, fromCache)
        Else
            '    we don't have a userID
            SyncLock URs
                For Each ur As UserRec In URs
                    If StringComparer.CurrentCultureIgnoreCase.Equals(ur.Name, UNam) AndAlso
                        StringComparer.CurrentCultureIgnoreCase.Equals(ur.Domain, DNam) Then
                        rtn = ur
                        UID = ur.UserID
                        Exit For
                    End If
                Next
            End SyncLock
        End If
        If rtn Is Nothing Then
            '    no ur so query the DB

            Using DB1Ents As New Database1Entities(DB1EConnectionString)
                Try
                    Dim retID As udpUserIDGetOrAddNoEmail_Result

                    Log4.Debug("Doing DB udpUserIDGetOrAddNoEmail")
                    Dim oor As Objects.ObjectResult(Of udpUserIDGetOrAddNoEmail_Result) = DB1Ents.udpUserIDGetOrAddNoEmail(UNam, DNam, refnum, ipAddr)

                    '
                    '   ur(User) return object
                    '

                    For Each retID In oor
                        Log4.Debug(String.Format("Got Sts {0} ID {1}", retID.RetStsValue, retID.RetID))
                        If retID.RetStsValue = 0 Then
                            If retID.RetID <> 0 Then
                                UID = retID.RetID
                                Dim LockoutTimeReset As DateTime
                                If retID.RetLockoutTimeReset.HasValue Then
                                    LockoutTimeReset = retID.RetLockoutTimeReset.Value
                                End If
                                If IsDate(LockoutTimeReset) Then
                                    Log4.Debug("retLockoutTimeReset=" & LockoutTimeReset.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeReset is not a Date")
                                End If
                                Dim LockoutTimeSetup As DateTime
                                If retID.RetLockoutTimeSetup.HasValue Then
                                    LockoutTimeSetup = retID.RetLockoutTimeSetup.Value
                                End If
                                If IsDate(LockoutTimeSetup) Then
                                    Log4.Debug("RetLockoutTimeSetup=" & LockoutTimeSetup.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeSetup is not a Date")
                                End If

                                rtn = New UserRec(UID,
                                                  retID.RetDomID,
                                                  DNam,
                                                  UNam,
                                                  retID.RetEmailMain,
                                                  retID.RetEmailAddl,
                                                  LockoutTimeReset,
                                                  LockoutTimeSetup)
                                Log4.Debug("Created new UserRec")
                                Exit For
                            End If
                        End If
                    Next

                Catch ex As Exception
                    Log4.Info(String.Format("UserRecGetOrAddNoEmail: Unable to retrieve/create DB record for user ""{0}"" on domain ""{1}""", UNam, DNam), ex)
                End Try
                If rtn IsNot Nothing Then
                    GetUQsFromDB(DB1Ents, rtn)
                    SyncLock URs
                        URs.Add(rtn)
                    End SyncLock
                End If
            End Using

        Else
            RecordUserActivity(UID, ActCode.ActUserFetched, refnum, ipAddr)
        End If

        If rtn IsNot Nothing Then
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Get a UserRec object out of the database after getting or adding it based only on user name and domain
    ''' State is NOT updated in this routine.
    ''' </summary>
    ''' <param name="DNam">name of domain of ur</param>
    ''' <param name="UNam">name of ur</param>
    ''' <param name="ADEmail">e-mail address (prim) of ur</param>
    ''' <returns>ur if found or new ur</returns>
    ''' <remarks>if DB access fails,returns nothing.</remarks>
    Protected Friend Shared Function UserRecGetOrAddNoEmailAddl(ByVal UID As Integer, ByVal DNam As String, UNam As String, ADEmail As String, refnum As Integer, SessID As String, ipAddr As String, ByRef fromCache As Boolean) As UserRec
        Dim rtn As UserRec = Nothing
        Dim ADSent As String = "ADEmail_Nothing_updated_to_StringEmpty"

        fromCache = False

        If ADEmail IsNot Nothing Then
            ADSent = ADEmail
        Else
            ADEmail = String.Empty
        End If
        Log4.Debug(String.Format("At UserRecGetOrAddNoEmailAddl with:{0}UID={1} DNam={2} UNam={3}{0}ADEmail={4} refnum={5} ipAddr={7}{0}SessID={6}", vbCrLf, UID, DNam, UNam, ADSent, refnum, SessID, ipAddr))
        If UID <> 0 Then
            rtn = UserRecGetByID(UID, SessID, fromCache)
        Else
            '    we don't have a userID
            SyncLock URs
                For Each ur As UserRec In URs
                    If StringComparer.CurrentCultureIgnoreCase.Equals(ur.Name, UNam) AndAlso
                        StringComparer.CurrentCultureIgnoreCase.Equals(ur.Domain, DNam) Then
                        rtn = ur
                        UID = ur.UserID
                        Exit For
                    End If
                Next
            End SyncLock
        End If
        If rtn Is Nothing Then
            '    no ur so query the DB

            Using DB1Ents As New Database1Entities(DB1EConnectionString)
                Try
                    Dim rdr As Objects.ObjectResult(Of udpUserIDGetOrAddNoAddlEmail_Result)
                    Dim retID As udpUserIDGetOrAddNoAddlEmail_Result

                    Log4.Debug("Doing DB udpUserIDGetOrAddNoAddlEmail")
                    rdr = DB1Ents.udpUserIDGetOrAddNoAddlEmail(UNam, DNam, ADEmail, ipAddr, refnum)

                    '
                    '   ur(User) return object
                    '

                    For Each retID In rdr
                        Log4.Debug(String.Format("Got Sts {0} ID {1}", retID.RetStsValue, retID.RetID))
                        If retID.RetStsValue = 0 Then
                            If retID.RetID <> 0 Then
                                UID = retID.RetID
                                Dim LockoutTimeReset As DateTime
                                If retID.RetLockoutTimeReset.HasValue Then
                                    LockoutTimeReset = retID.RetLockoutTimeReset.Value
                                End If
                                If IsDate(LockoutTimeReset) Then
                                    Log4.Debug("retLockoutTimeReset=" & LockoutTimeReset.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeReset is not a Date")
                                End If
                                Dim LockoutTimeSetup As DateTime
                                If retID.RetLockoutTimeSetup.HasValue Then
                                    LockoutTimeSetup = retID.RetLockoutTimeSetup.Value
                                End If
                                If IsDate(LockoutTimeSetup) Then
                                    Log4.Debug("RetLockoutTimeSetup=" & LockoutTimeSetup.ToString)
                                Else
                                    Log4.Debug("retLockoutTimeSetup is not a Date")
                                End If

                                rtn = New UserRec(UID,
                                                  retID.RetDomID,
                                                  DNam,
                                                  UNam,
                                                  retID.RetEmailMain,
                                                  retID.RetEmailAddl,
                                                  LockoutTimeReset,
                                                  LockoutTimeSetup)
                                Log4.Debug("Created new UserRec")
                                Exit For
                            End If
                        End If
                    Next

                Catch ex As Exception
                    Log4.Info(String.Format("UserRecGetOrAddNoEmailAddl: Unable to retrieve/create DB record for user ""{0}"" on domain ""{1}""", UNam, DNam), ex)
                End Try
                If rtn IsNot Nothing Then
                    GetUQsFromDB(DB1Ents, rtn)
                    SyncLock URs
                        URs.Add(rtn)
                    End SyncLock
                End If
            End Using
        Else
            RecordUserActivity(UID, ActCode.ActUserFetched, refnum, ipAddr)
        End If

        If rtn IsNot Nothing Then
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Get UserRec after we have UID
    ''' </summary>
    ''' <param name="UID">User Identifier</param>
    ''' <returns>(UserRec) - if UID was bad, returns nothing</returns>
    Protected Friend Shared Function UserRecGetByID(ByVal UID As String, ByVal SessID As String, Optional ByRef fromCache As Boolean = False) As UserRec
        fromCache = False
        Dim Mname As String = TraceHelper.GetMemberName

        Log4.Debug(String.Format("At {2} with ID {0} SID {1}", UID, SessID, Mname))
        Dim rtn As UserRec = Nothing

        SyncLock URs
            For Each ur As UserRec In URs
                If ur.UserID = UID Then
                    rtn = ur
                    fromCache = True
                    Exit For
                End If
            Next
        End SyncLock
        If rtn Is Nothing Then
            'If UserID was not found in the cache, is it really out there?
            Using DB1Ents As New Database1Entities(DB1EConnectionString)
                Try
                    Log4.Debug("Doing DB udpUserGetByID")
                    Dim ugr As List(Of UserGetResult) = (From u As User In DB1Ents.Users
                                                         Where u.ID = UID
                                                         Select New UserGetResult With {.RetID = u.ID,
                                                                                        .RetDomID = u.DomainID,
                                                                                        .RetDisabled = u.Disabled,
                                                                                        .RetLockoutTimeReset = u.LockoutTimeReset,
                                                                                        .RetLockoutTimeSetup = u.LockoutTimeSetup,
                                                                                        .RetUserName = u.UserName,
                                                                                        .RetEmailMain = u.Email,
                                                                                        .RetEmailAddl = u.EmailAddl}).ToList
                    Dim ugr0 As UserGetResult = Nothing
                    If ugr.Count > 0 Then
                        ugr0 = ugr(0)
                        If Not IsNothing(ugr0) Then
                            Dim dm As New Domain
                            ' If the domain ID is not active, the error is logged and dm stays the
                            ' new Domain created above. Ugr2Ur repeats the domain lookup only when
                            ' the name it receives is blank.
                            Dim domStr As String = GetDomainFromID(ugr0.RetDomID, Mname, dm)
                            If Not String.IsNullOrWhiteSpace(domStr) Then
                                mLog4.Log4.Error(domStr)
                            End If
                            rtn = Ugr2Ur(ugr0, dm.DomainName)
                        End If
                    End If
                    ' If GetUQsFromDB throws, the Catch below logs it. The record, already
                    ' assigned, is then returned without being added to the cache.
                    If rtn IsNot Nothing Then
                        GetUQsFromDB(DB1Ents, rtn)
                        SyncLock URs
                            URs.Add(rtn)
                        End SyncLock
                    End If
                Catch ex As Exception
                    Log4.Info(String.Format("GetUserRec: Unable to retrieve DB record for UID {0}", UID), ex)
                End Try
            End Using
        End If
        If rtn IsNot Nothing Then
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Get a UserRec object from the DB after retrieving it out of the cache if we can.  Key is domain/UName.
    ''' State is NOT updated by this routine.
    ''' StpState is not updated.
    ''' </summary>
    ''' <param name="DNam">name of domain of ur</param>
    ''' <param name="UNam">name of ur</param>
    ''' <returns>ur if successful,nothing if cannot find or db access fails</returns>
    Protected Friend Shared Function UserRecGetByName(DNam As String, UNam As String, SessID As String, ByRef fromCache As Boolean) As UserRec
        Log4.Debug(String.Format("At UserRecGetByName with:{0}DNam={1} UNam={2}{0}SessID={3}", vbCrLf, DNam, UNam, SessID))
        Dim rtn As UserRec = Nothing

        fromCache = False
        SyncLock URs
            For Each ur As UserRec In URs
                If StringComparer.CurrentCultureIgnoreCase.Equals(ur.Name, UNam) AndAlso
                    StringComparer.CurrentCultureIgnoreCase.Equals(ur.Domain, DNam) Then
                    rtn = ur
                    fromCache = True
                    Exit For
                End If
            Next
        End SyncLock

        If rtn Is Nothing Then
            'If user was not found in the cache, is it really out there?
            Using db1Ents As New Database1Entities(DB1EConnectionString)
                Try
                    Log4.Debug("Doing DB udpUserIDGet")
                    Dim dm As Domain = AppConfig.DomListActive.Single(Function(domItem As Domain) domItem.DomainName = DNam)
                    ' The user-name comparison runs in SQL, so its case rules come from the
                    ' database column's collation.
                    Dim ugr As List(Of UserGetResult) = (From u As User In db1Ents.Users
                                                         Where u.UserName = UNam _
                                                            AndAlso u.DomainID = dm.ID
                                                         Select New UserGetResult With {.RetID = u.ID,
                                                                                        .RetDomID = u.DomainID,
                                                                                        .RetDisabled = u.Disabled,
                                                                                        .RetLockoutTimeReset = u.LockoutTimeReset,
                                                                                        .RetLockoutTimeSetup = u.LockoutTimeSetup,
                                                                                        .RetUserName = u.UserName,
                                                                                        .RetEmailMain = u.Email,
                                                                                        .RetEmailAddl = u.EmailAddl}).ToList
                    Dim ugr0 As UserGetResult = Nothing
                    ' Duplicates are logged but not rejected; the first row returned is used.
                    If ugr.Count > 1 Then
                        Log4.Error(String.Format("More than one matching user found for DNam={0} DID={1} UNam={2}", DNam, dm.ID.ToString, UNam))
                    End If
                    If ugr.Count > 0 Then
                        ugr0 = ugr(0)
                        rtn = Ugr2Ur(ugr0, DNam)
                    End If
                    If rtn IsNot Nothing Then
                        GetUQsFromDB(db1Ents, rtn)
                        SyncLock URs
                            URs.Add(rtn)
                        End SyncLock
                    End If
                Catch ex As Exception
                    Log4.Info(String.Format("GetUserRec: Exception retrieving DB record for user=""{0}"" domain=""{1}""", UNam, DNam), ex)
                End Try
            End Using
        End If

        If rtn IsNot Nothing Then
            Dim ssnFound As Boolean = False
            For Each SID As String In rtn.SessIDs
                If SID = SessID Then
                    ssnFound = True
                    Exit For
                End If
            Next
            If Not ssnFound Then
                rtn.SessIDs.Add(SessID)
                Log4.Debug(String.Format("Added SID {0} to ur {1}", SessID, rtn.UserID))
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Writes the directory e-mail to the database when it differs from the stored value by ordinal
    ''' comparison, so two values differing only in letter case still trigger an update. A Nothing
    ''' ADEmail skips everything. Returns an empty string on success or when nothing is done. When
    ''' the procedure reports a non-zero status, returns that row's RetEmailAddl. The cache is not
    ''' changed here.
    ''' </summary>
    Protected Friend Shared Function updateADEmail(domID As Integer, uNam As String, ADEmail As String, DBEmail As String, SessID As String, IpAddr As String) As String
        Dim rtn As String = String.Empty
        Dim udp As udpUpdateADEMail_Result

        If ADEmail IsNot Nothing Then
            If IsNothing(DBEmail) Then
                DBEmail = String.Empty
            End If
            If (String.IsNullOrWhiteSpace(DBEmail) AndAlso Not String.IsNullOrWhiteSpace(ADEmail)) OrElse
                Not ADEmail.Equals(DBEmail, StringComparison.Ordinal) Then
                DBEmail = ADEmail

                Using DB1Ents As New Database1Entities(DB1EConnectionString)
                    Try
                        Dim rdr As Objects.ObjectResult(Of udpUpdateADEMail_Result)
                        rdr = DB1Ents.udpUpdateADEMail(uNam, domID, ADEmail, IpAddr)
                        For Each udp In rdr
                            ' Either status being non-zero counts as a failure. With several
                            ' failing rows, the value from the last one is returned.
                            If udp.RetStsValue <> 0 OrElse udp.RetStsValue2 <> 0 Then
                                '    error of some kind - log it and we cannot update email
                                Log4.Error(String.Format("ADEmailUpdate for user {1} got statuses {2} {3} SID:{0}{4}", vbCrLf, uNam, udp.RetStsValue, udp.RetStsValue2, SessID))
                                rtn = udp.RetEmailAddl
                            End If
                        Next
                    Catch ex As Exception
                        Log4.Error(String.Format("udpUserADEMailUpdate: DB error for user {0} ", uNam), ex)
                    End Try
                End Using
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Builds a UserRec from a query row; a Nothing row or RetID 0 gives Nothing. The domain name
    ''' comes from DNam, or, when that is blank, from the active domain list by RetDomID. If that
    ''' lookup fails, the error is logged and Nothing is returned. Blank or whitespace e-mails
    ''' become empty strings, and null lockout times become DateTime.MinValue.
    ''' </summary>
    Protected Friend Shared Function Ugr2Ur(ugr As UserGetResult, DNam As String) As UserRec
        Dim mn As String = TraceHelper.GetMemberName()
        Dim rtn As UserRec = Nothing
        If ugr IsNot Nothing Then
            Log4.Debug(String.Format("ugr.RetID={0}", ugr.RetID))
            If ugr.RetID <> 0 Then
                Dim domID As Integer = ugr.RetDomID
                Log4.Debug("RetDomID=" & domID.ToString)

                Dim DN As String
                If String.IsNullOrWhiteSpace(DNam) Then
                    ' if we were not told directly, get domain NAME from its ID
                    Dim dm As New Domain
                    Dim domStr As String = GetDomainFromID(domID, mn, dm)
                    If Not String.IsNullOrWhiteSpace(domStr) Then
                        mLog4.Log4.Error(domStr & vbCrLf & "ugr.RetID=" & ugr.RetID.ToString & " urg.RetUserName=" & ugr.RetUserName)
                        Return rtn
                        '    no domain name so can't really do anything
                    End If
                    DN = dm.DomainName
                Else
                    DN = DNam
                End If

                Dim Disabled As Boolean = False
                ' A RetDisabled of Nothing counts as enabled.
                If Not IsNothing(ugr.RetDisabled) Then
                    Disabled = ugr.RetDisabled
                End If
                Log4.Debug("RetDisabled=" & Disabled.ToString)
                Dim UNam As String = ugr.RetUserName
                Log4.Debug("RetUserName=" & UNam)

                Dim EmailMain As String = ugr.RetEmailMain
                If String.IsNullOrWhiteSpace(EmailMain) Then
                    EmailMain = String.Empty
                End If
                Log4.Debug("RetEmailMain=" & EmailMain)
                Dim EmailAddl As String = ugr.RetEmailAddl
                If String.IsNullOrWhiteSpace(EmailAddl) Then
                    EmailAddl = String.Empty
                End If
                Log4.Debug("RetEmailAddl=" & EmailAddl)

                Dim LockoutTimeReset As DateTime
                If ugr.RetLockoutTimeReset.HasValue Then
                    LockoutTimeReset = ugr.RetLockoutTimeReset.Value
                End If
                If IsDate(LockoutTimeReset) Then
                    Log4.Debug("retLockoutTimeReset=" & LockoutTimeReset.ToString)
                Else
                    Log4.Debug("retLockoutTimeReset is not a Date")
                End If
                Dim LockoutTimeSetup As DateTime
                If ugr.RetLockoutTimeSetup.HasValue Then
                    LockoutTimeSetup = ugr.RetLockoutTimeSetup.Value
                End If
                If IsDate(LockoutTimeSetup) Then
                    Log4.Debug("RetLockoutTimeSetup=" & LockoutTimeSetup.ToString)
                Else
                    Log4.Debug("retLockoutTimeSetup is not a Date")
                End If

                rtn = New UserRec(ugr.RetID, domID, DN, UNam, EmailMain, EmailAddl, LockoutTimeReset, LockoutTimeSetup)
                rtn.Disabled = Disabled
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Writes one activity row through udpUserActivity. Non-zero statuses and exceptions are only
    ''' logged and never reach the caller.
    ''' </summary>
    Protected Friend Shared Sub RecordUserActivity(UID As Integer, actnum As Integer, refnum As Integer, ipAddr As String)
        ' The log line labels ipAddr as SID.
        Log4.Debug(String.Format("At UserActLogin UID {1} act {4} code {2}{0} SID {3}", vbCrLf, UID, refnum, ipAddr, actnum))

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Dim rdr As Objects.ObjectResult(Of udpUserActivity_Result) = DB1Ents.udpUserActivity(UID, actnum, refnum, ipAddr)
                Dim uar As udpUserActivity_Result
                For Each uar In rdr
                    If uar.RetStsValue <> 0 Then
                        '    error of some kind - log it and we cannot update activity
                        Log4.Error(String.Format("UserActivity for user={1} got status={2} ipAddr={3}", vbCrLf, UID, uar.RetStsValue, ipAddr))
                    End If
                Next
            Catch ex As Exception
                Log4.Error(String.Format("udpUserActivity: DB error for user {0} ", UID), ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' update database for ur user's email
    ''' </summary>
    ''' <param name="UID">user ID</param>
    ''' <param name="origEM">email on file in old data store</param>
    ''' <param name="newEM">email on file in new data store</param>
    ''' <param name="SID">identifies current session in logs</param>
    ''' <param name="IpAddr">network IP-address for the request</param>
    ''' <returns>True if successful,False if not</returns>
    Protected Friend Shared Function EmailAddlUpdate(ByVal UID As Integer, ByVal origEM As String, _
                                                     ByVal newEM As String, SID As String, ByVal IpAddr As String) As Boolean
        ' Sends the old and new additional e-mail to udpUserEmailAddlUpdate and returns the
        ' RetFound of the last row. On True it copies newEM into the user's record, loading the
        ' record first if it is not cached. Nothing arguments become empty strings before the
        ' call. An exception or an empty result returns False and leaves the cache alone.
        Dim rtn As Boolean = False
        Dim udp As udpUserEmailAddlUpdate_Result
        Dim ForLog4o As String = origEM
        Dim ForLog4n As String = newEM

        If origEM Is Nothing Then
            ForLog4o = "origEM_Nothing_updated_to_StringEmpty"
            origEM = String.Empty
        End If
        If newEM Is Nothing Then
            ForLog4n = "newEM_Nothing_updated_to_StringEmpty"
            newEM = String.Empty
        End If
        Log4.Debug(String.Format("EmailAddlUpdate updating DB EmailAddl for {1} from |{2}| to |{3}| for session {0}{4}", vbCrLf, UID.ToString, ForLog4o, ForLog4n, SID))

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Dim rdr As Objects.ObjectResult(Of udpUserEmailAddlUpdate_Result) = DB1Ents.udpUserEmailAddlUpdate(UID, origEM, newEM, IpAddr)
                For Each udp In rdr
                    Log4.Debug(String.Format("udpUserEmailAddlUpdate for user {1} got statuses {2} {3} SID:{0}{4}", vbCrLf, UID, udp.RetStsValue, udp.RetStsValue2, SID))
                    If udp.RetStsValue <> 0 OrElse udp.RetStsValue2 <> 0 Then
                        '    error of some kind - log it and we cannot update email
                        Log4.Error(String.Format("udpUserEmailAddlUpdate for user {1} got statuses {2} {3} SID:{0}{4}", vbCrLf, UID, udp.RetStsValue, udp.RetStsValue2, SID))
                    End If
                    Log4.Debug(String.Format("udpUserEmailAddlUpdate for user {0} setting rslt={1}", UID, udp.RetFound.ToString))
                    rtn = udp.RetFound
                Next
            Catch ex As Exception
                Log4.Error(String.Format("udpUserEMailAddlUpdate: DB error for user {0} ", UID), ex)
            End Try
        End Using
        ' If UserRecGetByID has to load the record, it reads the row already updated above, so the
        ' assignment below writes the same value again.
        If rtn Then
            '    was updated in DB so update cache
            Dim asof As Boolean
            Dim ur As UserRec = UserRecGetByID(UID, SID, asof)
            If ur IsNot Nothing Then
                Dim oldea As String = String.Empty
                If Not String.IsNullOrWhiteSpace(ur.EmailAddl) Then
                    oldea = ur.EmailAddl
                End If
                Log4.Debug(String.Format("EmailAddlUpdate for user={0} ur.emailaddl={1} newEM={2} fromCache={3}", UID, oldea, newEM, asof.ToString))
                ur.EmailAddl = newEM
            Else
                '    this is defensive - couldn't pull user by ID
                Log4.Debug(String.Format("EmailAddlUpdate for user={0} ur was Nothing fromCache={1}", UID, asof))
            End If
        End If
        Log4.Debug(String.Format("EmailAddlUpdate for user={0} returning rslt={1}", UID, rtn.ToString))
        Return rtn
    End Function

    ''' <summary>
    ''' update database for ur user's email
    ''' </summary>
    ''' <param name="UID">user ID</param>
    ''' <param name="origEM">email on file in old data store</param>
    ''' <param name="newEM">email on file in new data store</param>
    ''' <param name="SID"></param>
    ''' <param name="IpAddr">IPAddr of request</param>
    ''' <remarks></remarks>
    Protected Friend Shared Sub ADEmailUpdate(ByVal UID As Integer, ByVal origEM As String, ByVal newEM As String, SID As String, IpAddr As String)
        Dim ForLog4o As String = origEM
        Dim ForLog4n As String = newEM
        Dim udp As udpUserADEMailUpdate_Result

        If origEM Is Nothing Then
            ForLog4o = "origEM_Nothing_updated_to_StringEmpty"
            origEM = String.Empty
        End If
        If newEM Is Nothing Then
            ForLog4n = "newEM_Nothing_updated_to_StringEmpty"
            newEM = String.Empty
        End If
        Log4.Debug(String.Format("Updating DB ADEmail for {1} from |{2}| to |{3}| for session {0}{4}", vbCrLf, UID.ToString, ForLog4o, ForLog4n, SID))

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Dim rdr As Objects.ObjectResult(Of udpUserADEMailUpdate_Result)
                rdr = DB1Ents.udpUserADEMailUpdate(UID, newEM, IpAddr)
                For Each udp In rdr
                    If udp.RetStsValue <> 0 OrElse udp.RetStsValue2 <> 0 Then
                        '    error of some kind - log it and we cannot update email
                        Log4.Error(String.Format("ADEmailUpdate for user {1} got statuses {2} {3} SID:{0}{4}", vbCrLf, UID, udp.RetStsValue, udp.RetStsValue2, SID))
                    End If
                Next
            Catch ex As Exception
                Log4.Error(String.Format("udpUserADEMailUpdate: DB error for user {0} ", UID), ex)
            End Try
        End Using

    End Sub


    ''' <summary>
    ''' Equal when the lengths match and every byte matches. Two empty arrays compare equal, since
    ''' len is -1 and the loop never runs. A Nothing argument throws. The method returns at the
    ''' first differing byte.
    ''' </summary>
    Public Shared Function BytesEqual(b1 As Byte(), b2 As Byte()) As Boolean
        Dim len As Integer = b1.Length - 1
        If b2.Length - 1 <> len Then
            Return False
        End If
        For i As Integer = 0 To len
            If b1(i) <> b2(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' if last char of passed string is a punctuation, remove it
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function RemoveEndPunc(ByVal txt As String) As String
        ' Drops at most one trailing character, judged by Unicode punctuation categories. What?!
        ' becomes What?, while a trailing $ or + stays, because those are symbols. An empty string
        ' is returned as it is.
        Dim ndx As Integer = txt.Length - 1
        If ndx >= 0 Then
            If Char.IsPunctuation(txt, ndx) Then
                txt = txt.Substring(0, ndx)
            End If
        End If
        Return txt
    End Function

    ''' <summary>
    ''' enter answer and optionally question into DB if necessary and add to UQ if not already present
    ''' </summary>
    ''' <param name="uid">user id</param>
    ''' <param name="SessID">related session ID</param>
    ''' <param name="cqid">Canned Question ID from CQ table</param>
    ''' <param name="txtq">User Question text</param>
    ''' <param name="aMd5">User Answer MD5 hash</param>
    ''' <param name="txth">User hint data text</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function QInsert(ByVal uid As Integer, SessID As String, ByVal cqid As Integer, ByVal txtq As String, ByVal aMd5 As Byte(), ByVal txth As String, ByVal ipAddr As String) As String

        '    ipAddr is only included for DB to accept,it doesn't actually update anything here
        Dim rtn As String = _Global.Gbl002s

        ' Stores a question in two database calls. The first, with no data, only reserves a QID,
        ' because EncryptRecord takes the QID as input. The second writes the encrypted record
        ' under that QID. The question is then added to the cached user record, and the canned
        ' question's usage count goes up by one. Returns String.Empty on success, Gbl003s after a
        ' database exception, and otherwise Gbl002s.
        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            ' if the stored procedure gets a qid of 0, it knows it's an add
            Dim qid As Integer = 0
            ' qBArr is Nothing for the reserving call. It later receives the encrypted record from
            ' EncryptRecord.
            Dim qBArr() As Byte = Nothing
            Try
                Log4.Debug("Doing DB udpQUpsert to get QID")
                Dim oor As Objects.ObjectResult(Of udpQUpsert_Result) = _
                    DB1Ents.udpQUpsert(qid, uid, ipAddr, qBArr)
                Dim bdR As udpQUpsert_Result = oor(0)
                qid = bdR.retQID
                ' On the first call, a valid reservation means one row affected, status 0, a
                ' non-zero new flag and a non-zero QID. Any other combination is only logged, and
                ' processing continues with whatever QID came back.
                If bdR.retRowsAffected <> 1 OrElse bdR.retStsValue1 <> 0 OrElse bdR.retNewFlag = 0 OrElse bdR.retQID = 0 Then
                    Log4.Error(String.Format("Error1 RowsAffected {0} inserting CQID {1} for UID {2} Sts1 {3} New {4} QID {5}", bdR.retRowsAffected, cqid, uid, bdR.retStsValue1, bdR.retNewFlag.ToString, qid))
                End If

            Catch ex As Exception
                Log4.Error(String.Format("Error1 adding question for ID {1}{0}", vbCrLf, uid), ex)
                rtn = _Global.Gbl003s
            End Try
            ' A QID of 0 means nothing was reserved, so no record is built. rtn is Gbl003s after
            ' an exception, and otherwise still Gbl002s.
            If qid = 0 Then
                Return rtn
            End If

            ' Question and hint are stored as UTF-16, two bytes per character, so a 4-character
            ' question takes 8 bytes.
            Dim bdatastr As Byte() = Encoding.Unicode.GetBytes(txtq)
            Dim hintstr As Byte() = Encoding.Unicode.GetBytes(txth)
            Dim qlen As Integer = bdatastr.Length
            Dim hlen As Integer = hintstr.Length
            Dim ad5len As Integer = aMd5.Length
            ' For example, question Pet? (8 bytes), a 16-byte MD5 answer hash and hint cat (6
            ' bytes) give a 37-byte buffer: header at 0–6, question at 7–14, hash at 15–30 and
            ' hint at 31–36.
            Dim nBArr(qlen + hlen + ad5len + dlQ.Q - 1) As Byte    ' 7 header bytes, then question, answer hash and hint
            Dim ndx As Integer
            ' The whole build, encrypt and write sequence runs under the lock, including the
            ' second database call. Concurrent question saves and question loads therefore wait
            ' for each other.
            SyncLock CryptoKeysLock
                Try
                    ' then set it up for the SP call
                    Crypto.GetMasterKeys(Crypto.k1, Crypto.k2, ConfigIDs.InstanceName)

                    ' BitConverter writes the canned question ID into bytes 0–3 in the machine's
                    ' byte order. GetUQsFromDB reads it back with BitConverter.ToInt32 from the
                    ' same offset.
                    Array.Copy(BitConverter.GetBytes(cqid), 0, nBArr, dlQ.CQID, 4)
                    ' Each length is a single byte, so any part above 255 bytes makes CByte throw
                    ' OverflowException. A 128-character question is 256 bytes and fails this way.
                    ' It reaches the outer Catch, which returns rtn without the second write,
                    ' leaving the reserved QID without data.
                    nBArr(dlQ.LenA) = CByte(ad5len)
                    nBArr(dlQ.LenH) = CByte(hlen)
                    nBArr(dlQ.LenQ) = CByte(qlen)
                    ndx = dlQ.Q   '   start question here
                    Array.Copy(bdatastr, 0, nBArr, ndx, qlen)
                    ndx += qlen
                    Array.Copy(aMd5, 0, nBArr, ndx, ad5len)
                    ndx += ad5len
                    Array.Copy(hintstr, 0, nBArr, ndx, hlen)
                    ' The QID goes into EncryptRecord, and GetUQsFromDB passes the same QID to
                    ' DecryptRecord, so each record is tied to the QID it was saved under.
                    Crypto.EncryptRecord(qid, nBArr, Crypto.k1, Crypto.k2, qBArr)
                    Try
                        Log4.Debug("Doing DB udpQUpsert to update BData")
                        Dim oor2 As Objects.ObjectResult = DB1Ents.udpQUpsert(qid, uid, ipAddr, qBArr)
                        Dim bdR2 As udpQUpsert_Result = DirectCast(oor2(0), udpQUpsert_Result)
                        qid = bdR2.retQID
                        ' On the second call the new flag must not be -1. As before, a mismatch is
                        ' only logged and processing continues.
                        If bdR2.retRowsAffected <> 1 OrElse bdR2.retStsValue1 <> 0 OrElse bdR2.retNewFlag = -1 OrElse bdR2.retQID = 0 Then
                            Log4.Error(String.Format("Error2 RowsAffected {0} updating CQID {1} for UID {2} Sts1 {3} New {4} QID {5}", bdR2.retRowsAffected, cqid, uid, bdR2.retStsValue1, bdR2.retNewFlag.ToString, qid))
                        End If

                    Catch ex As Exception
                        Log4.Error(String.Format("Error2 adding QID {1} for UID {2}{0}", vbCrLf, qid, uid), ex)
                        rtn = _Global.Gbl003s
                        ' Returning inside the Try still runs the Finally below, so keys and
                        ' buffers are cleared on every exit from this block.
                        Return rtn
                    End Try
                Catch ex As Exception
                    Log4.Error(String.Format("Encryption error adding QID {1} for UID {2} CQID {3}{0}", vbCrLf, qid, uid, cqid), ex)
                    Return rtn
                Finally
                    ' The shared keys and the plaintext buffers are zeroed while the lock is still
                    ' held, so no other request sees them filled.
                    If Crypto.k1 IsNot Nothing Then Array.Clear(Crypto.k1, 0, Crypto.k1.Length)
                    If Crypto.k2 IsNot Nothing Then Array.Clear(Crypto.k2, 0, Crypto.k2.Length)
                    If hintstr IsNot Nothing Then
                        Array.Clear(hintstr, 0, hintstr.Length)
                        hintstr = Nothing
                    End If
                    If bdatastr IsNot Nothing Then
                        Array.Clear(bdatastr, 0, bdatastr.Length)
                        hintstr = Nothing
                    End If
                    If nBArr IsNot Nothing Then
                        Array.Clear(nBArr, 0, nBArr.Length)
                        hintstr = Nothing
                    End If
                End Try
            End SyncLock

            Dim asof As Boolean
            Dim ur As UserRec = UserRecGetByID(uid, SessID, asof)

            ' The cached entry holds the plaintext question, answer hash and hint, together with
            ' the encrypted bytes just written.
            Dim uq As New UQ
            uq.QID = qid
            uq.QText = txtq
            uq.QAnsMd5 = aMd5
            uq.QHint = txth
            uq.QCQID = cqid
            uq.Bdata = qBArr
            ' The question is stored; without a record here, the next lookup reads it from the database.
            If ur IsNot Nothing Then ur.UQs.Add(uq)

            ' Success is decided here. A failure in the usage update below is logged but does not
            ' change the empty return value.
            rtn = String.Empty

            Try
                Log4.Debug("Doing DB udpCQUsageUpdate")
                Dim rowsaff As New Objects.ObjectParameter("rowsAfftd", GetType(Integer))
                ' Raises the canned question's usage count by 1. The procedure reports the
                ' affected rows through the output parameter, which is read after the call.
                DB1Ents.udpCQUsageUpdate(cqid, 1, rowsaff)
                Dim rv As Integer = CInt(rowsaff.Value)
                If rv <> 1 Then
                    Log4.Error(String.Format("RowsAffected was {0} when updating usage for canned question ID {1}", rv, cqid))
                End If
            Catch ex As Exception
                Log4.Error(String.Format("Error updating usage for canned question ID {1}{0}", vbCrLf, cqid), ex)
            End Try
        End Using

        Return rtn
    End Function

    ''' <summary>
    ''' Removes the question from the cached record first, remembering its canned question ID, or -1
    ''' when the question was not in the list. It then deletes the question in the database with
    ''' that ID. Returns True whenever the procedure call completes, even if it reports non-zero
    ''' statuses, which are only logged. An exception is written to the event log and to log4net,
    ''' and returns False.
    ''' </summary>
    Protected Friend Shared Function QDelete(uid As Integer, SessID As String, qid As Integer, reqpath As String, ipAddr As String) As Boolean
        '    ipAddr only included for DB to accept
        Dim rtn As Boolean = False
        Dim asof As Boolean

        Dim cqid As Integer = -1
        Dim ur As UserRec = UserRecGetByID(uid, SessID, asof)
        Dim uql As List(Of UQ) = ur.UQs
        For Each uq As UQ In uql
            If uq.QID = qid Then
                '    this _should_ be it - remove it from the UQs list
                cqid = uq.QCQID
                ' Exit For right after Remove is required, because continuing a For Each over a
                ' list that has just changed throws InvalidOperationException.
                uql.Remove(uq)
                Exit For
            End If
        Next

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Log4.Debug("In QDelete doing DB udpQDelete")
                Dim rowsaff As New Objects.ObjectParameter("rowsAfftd", GetType(Integer))
                Dim oor As Objects.ObjectResult = DB1Ents.udpQDelete(qid, uid, cqid, ipAddr, rowsaff)
                For Each udp As udpQDelete_Result In oor
                    If udp.RetStatus1 + udp.RetStatus2 <> 0 Then
                        '   error someplace along the way - log the problem
                        Log4.Error("QDelete got statuses " & udp.RetStatus1.ToString & " " & udp.RetStatus2.ToString)
                    End If
                Next
                rtn = True
            Catch ex As Exception
                MyEventLogger.LogEvent(reqpath, ex)
                Log4.Error("QDelete exception for " & reqpath, ex)
            End Try
        End Using

        Return rtn
    End Function

    ''' <summary>
    ''' Replaces the record's question list with this user's rows from QViews. Each record is then
    ''' decrypted with its QID, and the plaintext is split into canned ID, question, answer hash and
    ''' hint using the dlQ offsets. UID 0 leaves the list untouched. A query error is logged and
    ''' rethrown. A decryption error is wrapped in an ApplicationException, logged as fatal and
    ''' thrown.
    ''' </summary>
    Private Shared Sub GetUQsFromDB(DB1Ents As Database1Entities, ByRef ur As UserRec)
        Dim UID As Integer = ur.UserID
        If UID <> 0 Then
            Dim uq As IQueryable(Of UQ)

            ' Clearing first means a failed query leaves the record with no questions, not with
            ' the old ones.
            ur.UQs.Clear()
            Try
                Log4.Debug("Accessing DB QView for UID " & UID.ToString)
                uq = From qv As QView In DB1Ents.QViews
                     Where qv.UID = UID
                     Select New UQ With {.QID = qv.QID, .Bdata = qv.BData}
                ' ToList runs the query. The view supplies only QIDs and encrypted bytes; every
                ' other field comes from decryption below.
                ur.UQs = uq.ToList
            Catch ex As Exception
                Log4.Error("Error accessing DB QView for UID " & UID, ex)
                Throw
            End Try
            SyncLock CryptoKeysLock
                Try
                    Crypto.GetMasterKeys(Crypto.k1, Crypto.k2, ConfigIDs.InstanceName)
                    Dim OnePlainText As Byte() = Nothing
                    For Each usrQ As UQ In ur.UQs
                        ' Rows with no encrypted data keep only their QID.
                        If usrQ.Bdata IsNot Nothing Then
                            Dim qid As Integer = usrQ.QID
                            Crypto.DecryptRecord(qid, usrQ.Bdata, Crypto.k1, Crypto.k2, OnePlainText)
                            usrQ.QCQID = BitConverter.ToInt32(OnePlainText, dlQ.CQID)
                            ' For example, header bytes 4–6 holding 8, 16 and 6 place the question
                            ' at bytes 7–14, the hash at 15–30 and the hint at 31–36, the reverse
                            ' of the layout QInsert builds.
                            Dim qlen As Integer = OnePlainText(dlQ.LenQ)
                            Dim alen As Integer = OnePlainText(dlQ.LenA)
                            Dim hlen As Integer = OnePlainText(dlQ.LenH)
                            Dim curp As Integer = dlQ.Q
                            usrQ.QText = Encoding.Unicode.GetString(OnePlainText, curp, qlen)
                            curp += qlen
                            ' ReDim gives the hash array upper bound alen-1, so it holds exactly
                            ' alen bytes; alen 0 gives an empty array.
                            ReDim usrQ.QAnsMd5(alen - 1)
                            Array.Copy(OnePlainText, curp, usrQ.QAnsMd5, 0, alen)
                            curp += alen
                            usrQ.QHint = Encoding.Unicode.GetString(OnePlainText, curp, hlen)

                        End If
                    Next
                Catch ex As Exception
                    ' The original exception becomes the inner exception, so both the log and the
                    ' caller see it.
                    Dim appEx As New ApplicationException("Error decrypting security questions gotten from database", ex)
                    Log4.Fatal(appEx)
                    Throw appEx
                Finally
                    ' The keys are cleared on success and on failure alike, while the lock is
                    ' still held.
                    If Crypto.k1 IsNot Nothing Then
                        For i As Integer = 0 To Crypto.k1.Length - 1
                            Crypto.k1(i) = &H0 'do not remove this line
                        Next i
                    End If
                    If Crypto.k2 IsNot Nothing Then
                        For i As Integer = 0 To Crypto.k2.Length - 1
                            Crypto.k2(i) = &H0 'do not remove this line
                        Next i
                    End If
                End Try
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Returns the activity rows the procedure reports since dat. When the call fails, it logs the
    ''' failure to the event log and log4net and returns Nothing, so callers have to tell Nothing
    ''' apart from an empty list.
    ''' </summary>
    Protected Friend Shared Function GetUserActivitySince(UID As Integer, _
                                                          dat As Date, reqpath As String) As List(Of udpUserActivitySince_Result)
        Dim rtn As List(Of udpUserActivitySince_Result) = Nothing

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Log4.Debug("In GetUserActivitySince doing DB udpUserActivitySince")
                Dim oor As Objects.ObjectResult(Of udpUserActivitySince_Result) = _
                    DB1Ents.udpUserActivitySince(UID, dat)

                rtn = oor.ToList
                Exit Try
            Catch ex As Exception
                MyEventLogger.LogEvent(reqpath, ex)
                Log4.Error("GetUserActivitySince exception for " & reqpath, ex)
            End Try
        End Using

        Return rtn
    End Function

    ''' <summary>
    ''' Writes the reset lockout time to the database and, on success, to the cached record. Success
    ''' needs a result set in which every row is found with status 0. A result set with no rows also
    ''' counts as success, because rtn is set True before the loop. Exceptions are logged, return
    ''' False and leave the cache as it was.
    ''' </summary>
    Protected Friend Shared Function SetUserRSLOTim(UID As Integer, _
                                                    dat As Date, reqpath As String, SID As String) As Boolean
        Dim asof As Boolean
        Dim rtn As Boolean = False

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Log4.Debug("In SetUserRSLOTim doing DB udpUserRSLOTim")
                Dim oor As Objects.ObjectResult(Of udpUserLockoutReset_Result) = _
                    DB1Ents.udpUserLockoutReset(UID, dat)
                If oor IsNot Nothing Then
                    rtn = True
                    For Each aur As udpUserLockoutReset_Result In oor
                        If aur.RetFound = False OrElse aur.RetStsValue <> 0 Then
                            Log4.Error(String.Format("SetUserRSLOTim DB Error setting LockoutTimeReset for user: {0} Found: {1} Sts: {2}", UID, aur.RetFound, aur.RetStsValue))
                            rtn = False
                        End If
                    Next
                Else
                    Log4.Error(String.Format("SetUserRSLOTim DB Error setting LockoutTimeReset for user: {0} - No results returned", UID))
                End If
                Exit Try
            Catch ex As Exception
                Log4.Error("SetUserRSLOTim exception for " & reqpath, ex)
            End Try
        End Using

        If rtn Then
            ' If the record is not cached, it is loaded here already holding the new time. The
            ' assignment therefore only changes a copy that was already cached.
            Dim ur As UserRec = UserRecGetByID(UID, SID, asof)
            If ur IsNot Nothing Then
                ur.LockoutTimeReset = dat
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Same pattern as SetUserRSLOTim, for the setup lockout time, through udpUserLockoutSetup.
    ''' </summary>
    Protected Friend Shared Function SetUserSULOTim(UID As Integer, _
                                                    dat As Date, reqpath As String, SID As String) As Boolean
        Dim asof As Boolean
        Dim rtn As Boolean = False

        Using DB1Ents As New Database1Entities(DB1EConnectionString)
            Try
                Log4.Debug("In SetUserSULOTim doing udpUserLockoutSetup")
                Dim oor As Objects.ObjectResult(Of udpUserLockoutSetup_Result) = _
                    DB1Ents.udpUserLockoutSetup(UID, dat)
                If oor IsNot Nothing Then
                    rtn = True
                    For Each aur As udpUserLockoutSetup_Result In oor
                        If aur.RetFound = False OrElse aur.RetStsValue <> 0 Then
                            Log4.Error(String.Format("SetUserSULOTim DB Error setting LockoutTimeSetup for user: {0} Found: {1} Sts: {2}", UID, aur.RetFound, aur.RetStsValue))
                            rtn = False
                        End If
                    Next
                Else
                    Log4.Error(String.Format("SetUserSULOTim DB Error setting LockoutTimeSetup for user: {0} - No results returned", UID))
                End If
                Exit Try
            Catch ex As Exception
                Log4.Error("SetUserSULOTim exception for " & reqpath, ex)
            End Try

        End Using

        If rtn Then
            Dim ur As UserRec = UserRecGetByID(UID, SID, asof)
            If ur IsNot Nothing Then
                Log4.Debug(String.Format("In SetUserSULOTim setting ur.LockoutTimeSetup={0} was={1}", dat, ur.LockoutTimeSetup))
                ur.LockoutTimeSetup = dat
            End If
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Checks that the account exists in the directory configured for the domain ID, without
    ''' checking a password. Sets uservalid to the name the directory returns and, when the
    ''' directory has one, emailMain to the directory e-mail; otherwise emailMain keeps the value
    ''' passed in. Returns True when a principal was found. A lookup error or an unknown domain ID
    ''' returns False after logging.
    ''' </summary>
    Public Shared Function CheckUserExists(domId As Integer, UNam As String, ByRef uservalid As String, ByRef emailMain As String) As Boolean
        Log4.Debug("At Gbl CheckUserExists")
        Dim Mname As String = TraceHelper.GetMemberName

        uservalid = String.Empty

        Dim pc As PrincipalContext = Nothing

        Dim dm As New Domain
        Dim domStr As String = GetDomainFromID(domId, Mname, dm)
        If Not String.IsNullOrWhiteSpace(domStr) Then
            mLog4.Log4.Error(domStr & vbCrLf & "UNam=" & UNam)
            Return False
        End If
        '    we have the domain name now go ahead and authenticate

        Dim co As ContextOptions = dm.ContextOptions And ssprContextOptions.COMask

        '   this block is just used to dispose of the context variables no matter what happens in the evaluations

        Try
            ' The stored options keep connection flags in the low six bits and credential-check
            ' flags above them, and the mask keeps only the connection flags. For a stored 325
            ' (256+64+4+1), co is 5, Negotiate plus SecureSocketLayer, since the low bits match
            ' the ContextOptions values.
            Try
                Select Case dm.ContextType
                    Case ContextType.ApplicationDirectory
                        ' Application directory servers are addressed as server:port, and users
                        ' there are found by user principal name.
                        Dim adstr As String = dm.Server & ":" & dm.Port.ToString()
                        pc = New PrincipalContext(ContextType.ApplicationDirectory, adstr, dm.ContainerDN, co, dm.Username, dm.Password)
                        Log4.Debug("At Gbl CheckUserExists have PC for AD")
                        Using up As UserPrincipal = UserPrincipal.FindByIdentity(pc, IdentityType.UserPrincipalName, UNam)
                            If up IsNot Nothing Then
                                uservalid = up.UserPrincipalName
                                If up.EmailAddress IsNot Nothing Then
                                    emailMain = up.EmailAddress
                                End If
                            End If
                        End Using

                    Case ContextType.Domain

                        ' The password is passed as a sixth argument that the format string never
                        ' refers to, so it is not written to the log.
                        Log4.Debug(String.Format("About to get Domain PrincipalContext with:{0}Server={1} ContainerDN={2} co={3} Username={4} Password=[PasswordNotShown]", vbCrLf, dm.Server, dm.ContainerDN, co, dm.Username, dm.Password))
                        pc = New PrincipalContext(ContextType.Domain, dm.Server, dm.ContainerDN, co, dm.Username, dm.Password)
                        Log4.Debug("At Gbl CheckUserExists have PC for Domain")
                        Dim up As UserPrincipal = Nothing
                        Try
                            ' Domain users are found by SAM account name, so UNam must be the
                            ' short logon name. An exception here is logged, and uservalid stays
                            ' empty.
                            up = UserPrincipal.FindByIdentity(pc, IdentityType.SamAccountName, UNam)
                            If up IsNot Nothing Then
                                uservalid = up.SamAccountName
                                If up.EmailAddress IsNot Nothing Then
                                    emailMain = up.EmailAddress
                                End If
                            End If
                        Catch ex As Exception
                            Log4.Error("Exception doing UserPrincipal.FindByIdentity", ex)
                        Finally
                            If up IsNot Nothing Then
                                up.Dispose()
                                up = Nothing
                            End If
                        End Try
                    Case ContextType.Machine
                        ' The machine context uses the local computer's accounts; the domain's
                        ' server, container and credentials are not passed.
                        pc = New PrincipalContext(ContextType.Machine)
                        Log4.Debug("At Gbl CheckUserExists have PC for Machine")
                        Using up As UserPrincipal = UserPrincipal.FindByIdentity(pc, IdentityType.SamAccountName, UNam)
                            If up IsNot Nothing Then
                                uservalid = up.SamAccountName
                                If up.EmailAddress IsNot Nothing Then
                                    emailMain = up.EmailAddress
                                End If
                            End If
                        End Using
                    Case Else
                        ' Caught by the Catch just below, so an unknown context type ends in
                        ' False, not in an exception.
                        Throw New ApplicationException(String.Format("Invalid Context Type {0} for DomainID {1}", dm.ContextType, domId))
                End Select
                Log4.Debug("At Gbl CheckUserExists with uservalid |" & uservalid & "|")
            Catch ex As Exception
                Log4.Error(String.Format("Exception getting {0} PrincipalContext for domain ID {1} options {2}", CType(dm.ContextType, ContextType).ToString, domId, co), ex)
            End Try

        Finally
            Log4.Debug("At Finally for Gbl CheckUserExists")
            ' The context is disposed on every path. UserPrincipal objects were already disposed
            ' by Using or by the inner Finally.
            If pc IsNot Nothing Then
                Log4.Debug("pc is not nothing so disposing")
                pc.Dispose()
                pc = Nothing
            End If
        End Try
        Return Not String.IsNullOrWhiteSpace(uservalid)
    End Function

    ''' <summary>
    ''' Members count up from 0 to 6, then Server is set to 8, so no member has the value 7.
    ''' </summary>
    Protected Friend Enum dlDom
        ContextType                     '   integer
        ContextOpt                      '   integer
        LenServer                       '   integer
        LenCont                         '   integer
        LenUN                           '   integer
        LenPW                           '   integer
        Port                            '   integer
        Server = 8                      '   string
    End Enum

    ''' <summary>
    ''' Sets dm to the single active domain with this ID and returns an empty string. When none or
    ''' several domains match, dm keeps the value the caller passed, and the return is a message
    ''' naming the caller mn and listing every active domain as ID=Name, one per line. Callers test
    ''' the return for blankness.
    ''' </summary>
    Public Shared Function GetDomainFromID(domId As Integer, mn As String, ByRef dm As Domain) As String
        Dim rtn As String = String.Empty
        Try
            dm = AppConfig.DomListActive.Single(Function(domitm As Domain) domitm.ID = domId)
        Catch ex As Exception
            Dim sb As New StringBuilder
            ' A loop variable of its own: dm is the caller's and stays as it was.
            For Each d As Domain In AppConfig.DomListActive
                sb.AppendLine(String.Format("{0}={1}", d.ID.ToString, d.DomainName))
            Next
            rtn = String.Format("In {1}:{0}Bad domID={2} DomListActive.Count={3}{0}{4}", vbCrLf, mn, domId, AppConfig.DomListActive.Count.ToString, sb.ToString)
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Byte offsets in a decrypted question record: a 4-byte canned ID at 0, three one-byte lengths
    ''' at 4, 5 and 6, and variable data from 7 on. Q is both the start of the question and the
    ''' length of the header.
    ''' </summary>
    Protected Friend Enum dlQ
        CQID = 0                        '   integer
        LenQ = 4                        '   byte
        LenA = 5                        '   byte
        LenH = 6                        '   byte
        Q = 7                           '   variable length not redundant field
    End Enum

    ''' <summary>
    ''' Finds the account the same way CheckUserExists does, then checks the password with
    ''' ValidateCredentials on the same context. On success it creates custPrin with an identity of
    ''' the form DomainName\account. Returns False when the account is missing, the password is
    ''' rejected or a lookup fails. If the server cannot be reached, emailMain is also set to the
    ''' ServerDown marker.
    ''' </summary>
    Public Shared Function AuthenticateUser(ByVal UID As Integer, ByVal domId As Integer, ByVal UNam As String, ByVal Pwd As String, _
                                            ByRef uservalid As String, ByRef emailMain As String, ByRef custPrin As CustomPrincipal) As Boolean
        Log4.Debug(String.Format("At Gbl AuthenticateUser UID={0} domID={1} UNam={2}", UID, domId, UNam))
        Dim Mname As String = TraceHelper.GetMemberName

        Dim rtn As Boolean = False
        uservalid = String.Empty

        Dim pc As PrincipalContext = Nothing
        Dim pi As System.Security.Principal.GenericIdentity = Nothing

        Dim dm As New Domain
        Dim domStr As String = GetDomainFromID(domId, Mname, dm)
        If Not String.IsNullOrWhiteSpace(domStr) Then
            mLog4.Log4.Error(domStr & vbCrLf & String.Format("UID={0} UNam={1}", UID, UNam))
            Return False
        End If
        '    we have the domain name now go ahead and authenticate

        Dim co As ContextOptions = dm.ContextOptions And ssprContextOptions.COMask

        '   this block is just used to dispose of the context variables no matter what happens in the evaluations

        Try
            Select Case dm.ContextType
                Case ContextType.ApplicationDirectory
                    Dim adstr As String = dm.Server & ":" & dm.Port.ToString()
                    pc = New PrincipalContext(ContextType.ApplicationDirectory, adstr, dm.ContainerDN, co, dm.Username, dm.Password)
                    Log4.Debug("At Gbl AuthenticateUser have PC for AD")
                    Using up As UserPrincipal = UserPrincipal.FindByIdentity(pc, IdentityType.UserPrincipalName, UNam)
                        If up IsNot Nothing Then
                            uservalid = up.UserPrincipalName
                            pi = New System.Security.Principal.GenericIdentity(dm.DomainName & "\" & up.UserPrincipalName)
                            If up.EmailAddress IsNot Nothing Then
                                emailMain = up.EmailAddress
                            End If
                        End If
                    End Using

                Case ContextType.Domain

                    Log4.Debug(String.Format("About to get Domain PrincipalContext with:{0}Server={1} ContainerDN={2} co={3} Username={4} Password=[PasswordNotShown]", vbCrLf, dm.Server, dm.ContainerDN, co, dm.Username, dm.Password))
                    pc = New PrincipalContext(ContextType.Domain, dm.Server, dm.ContainerDN, co, dm.Username, dm.Password)
                    Log4.Debug("At Gbl AuthenticateUser have PC for Domain")
                    Dim up As UserPrincipal = Nothing
                    Try
                        up = UserPrincipal.FindByIdentity(pc, IdentityType.SamAccountName, UNam)
                        If up IsNot Nothing Then
                            uservalid = up.SamAccountName
                            pi = New System.Security.Principal.GenericIdentity(dm.DomainName & "\" & up.SamAccountName)
                            If up.EmailAddress IsNot Nothing Then
                                emailMain = up.EmailAddress
                            End If
                        End If
                    Catch ex As Exception
                        Log4.Error("Exception doing UserPrincipal.FindByIdentity", ex)
                    Finally
                        If up IsNot Nothing Then
                            up.Dispose()
                            up = Nothing
                        End If
                    End Try
                Case ContextType.Machine
                    pc = New PrincipalContext(ContextType.Machine)
                    Log4.Debug("At Gbl AuthenticateUser have PC for Machine")
                    Using up As UserPrincipal = UserPrincipal.FindByIdentity(pc, IdentityType.SamAccountName, UNam)
                        If up IsNot Nothing Then
                            uservalid = up.SamAccountName
                            pi = New System.Security.Principal.GenericIdentity(dm.DomainName & "\" & up.SamAccountName)
                            If up.EmailAddress IsNot Nothing Then
                                emailMain = up.EmailAddress
                            End If
                        End If
                    End Using
                Case Else
                    Throw New ApplicationException(String.Format("Invalid Context Type {0} for DomainID {1}", dm.ContextType, domId))
            End Select
            Log4.Debug("At Gbl AuthenticateUser with uservalid |" & uservalid & "|")
            If Not String.IsNullOrWhiteSpace(uservalid) Then
                ' The credential-check flags sit in bits 6 to 8, and shifting right by 6 aligns
                ' them with ContextOptions: a stored 325 gives 325 >> 6 = 5, Negotiate plus
                ' SecureSocketLayer. A result of 0 means no such flags are stored, and the
                ' overload without options is used.
                Dim vco As ContextOptions = CType(dm.ContextOptions >> ssprContextOptions.VCShift, ContextOptions)
                If vco <> 0 Then
                    ' ValidateCredentials receives UNam as the user typed it, not the uservalid
                    ' name the directory returned.
                    rtn = pc.ValidateCredentials(UNam, Pwd, vco)
                Else
                    rtn = pc.ValidateCredentials(UNam, Pwd)
                End If
                If rtn Then
                    custPrin = New CustomPrincipal(pi, domId, UID, emailMain)
                End If
            End If
        Catch ex As PrincipalServerDownException
            ' This clause comes before the general Exception clause so that an unreachable server
            ' can be flagged through emailMain.
            Log4.Error(String.Format("Exception getting {0} PrincipalContext for domain ID {1} options {2}", CType(dm.ContextType, ContextType).ToString, domId, co.ToString), ex)
            emailMain = ServerDown
        Catch ex As Exception
            Log4.Error(String.Format("Exception getting {0} PrincipalContext for domain ID {1} options {2}", CType(dm.ContextType, ContextType).ToString, domId, co.ToString), ex)
        Finally
            Log4.Debug("At Finally for Gbl AuthenticateUser")
            If pc IsNot Nothing Then
                Log4.Debug("pc is not nothing so disposing")
                pc.Dispose()
                pc = Nothing
            End If
        End Try
        Return rtn
    End Function

    Public Shared Sub NoBrowserCaching(req As HttpRequest, Rsp As HttpResponse)
        Log4.Debug("Setting nocaching for " & req.Path)
        Rsp.AppendHeader("Cache-Control", "no-cache; private; no-store; must-revalidate;max-stale=0; post-check=0; pre-check=0; max-age=0")
        Rsp.AppendHeader("Pragma", "no-cache")
        Rsp.AppendHeader("Expires", "0")
        Rsp.CacheControl = "no-cache"
        Rsp.Expires = -1
        Rsp.ExpiresAbsolute = New DateTime(1900, 1, 1)
        Rsp.Cache.SetAllowResponseInBrowserHistory(False)
        Rsp.Cache.SetExpires(DateTime.UtcNow.AddMinutes(-1))
        Rsp.Cache.SetCacheability(HttpCacheability.NoCache)
        Rsp.Cache.SetNoStore()
    End Sub

    ''' <summary>
    ''' Given a URI, redirect the user to the corresponding HTTPS_Server config variable + the URI
    ''' </summary>
    ''' <param name="newpage">New page name from project root</param>
    ''' <param name="RequestURI">Current request</param>
    ''' <returns>new URL for redirect to HTTPS server</returns>
    Public Shared Function MakeURLSecure(newpage As String, RequestURI As System.Uri) As String
        ' Builds the HTTPS address for newpage. Without a configured WebpagesHTTPSRoot, it edits
        ' the request URL: the scheme becomes https, port 80 becomes 443 while any other port is
        ' kept, the page part of the path is replaced by newpage, and the query string stays. With
        ' WebpagesHTTPSRoot set, the result is that root plus newpage, and the request URL only
        ' appears in the log.
        Log4.Debug("At MakeURLSecure with newpage=" & newpage & vbCrLf & "RequestURI=" & RequestURI.ToString)
        Dim tmp As String
        Dim ub As New UriBuilder(RequestURI)
        Dim orgpath As String = ub.Path

        '    convert to "secured" url
        ub.Scheme = "https"
        If ub.Port = 80 Then
            ub.Port = 443
        End If

        'first strip off any directories at the beginning and just keep what looks like an aspx page name with option SecuredPages prefix
        'there doesn't seem to be an easy way to transpose from public to secured folder
        Dim patrn As String = "/(SecuredPages/[^/]*\.aspx|[^/]*\.aspx)"
        ' The pattern takes the first /SecuredPages/name.aspx or /name.aspx in the path. For
        ' /Public/Reset.aspx the group is Reset.aspx, because no .aspx follows /Public before the
        ' next slash.
        Dim m As Match = Regex.Match(orgpath, patrn, RegexOptions.IgnoreCase)

        Dim grps As GroupCollection = m.Groups
        If grps.Count <> 2 Then Throw New ApplicationException("MakeURLSecure couldn't parse URL: " & RequestURI.ToString)

        If String.IsNullOrWhiteSpace(AppConfig.WebpagesHTTPSRoot) Then
            ' Replace swaps every occurrence of the matched page text in the path. For example,
            ' /SecuredPages/Setup.aspx with newpage ErrorPage.aspx becomes /ErrorPage.aspx.
            ub.Path = ub.Path.Replace(grps.Item(1).Value, newpage)
            tmp = ub.ToString()
            ' For every target except the setup page, the first /SecuredPages found anywhere in
            ' the URL, in whatever case it is written, is located. Every exact copy of that text
            ' is then removed from the URL.
            If Not newpage = "SecuredPages/Setup.aspx" Then
                patrn = "(/SecuredPages)"
                m = Regex.Match(tmp, patrn, RegexOptions.IgnoreCase)
                grps = m.Groups
                If grps.Count = 2 Then
                    tmp = tmp.Replace(grps.Item(1).Value, String.Empty)
                End If
            End If
        Else
            Log4.Debug("Using WebpagesHTTPSRoot plus: " & newpage)
            tmp = AppConfig.WebpagesHTTPSRoot & newpage
        End If

        Log4.Debug("MakeURLSecure return=" & tmp)
        Return tmp
    End Function

    ''' <summary>
    ''' manage a few session variables that indicate that the user doesn't know info that
    ''' is needed and that a numeric passed in querystring will give the sequence in which they
    ''' used those params
    ''' </summary>
    ''' <param name="ssn">Current session state</param>
    Protected Friend Shared Sub SessionClear(ssn As HttpSessionState)
        ' HttpSessionState.Remove does nothing for a missing key, so this can run on a session
        ' that never held these values.
        ssn.Remove("UQIndexes")
        ssn.Remove("QAns")
        ssn.Remove("UID")
        ssn.Remove("QIndex")
    End Sub

    ''' <summary>
    ''' Fills the outputs from the session. UID comes from the session value; name and domain come
    ''' from that user's record, which is loaded if not cached. When that yields no name, they come
    ''' from the UserName and DomId session values instead, where a missing DomId becomes 0. UID and
    ''' DomId keep the caller's values when nothing assigns them. Any exception is logged at Info
    ''' and leaves whatever was already set.
    ''' </summary>
    Protected Friend Shared Sub GetUserFromSession(ssn As HttpSessionState, ByRef UserName As String, ByRef UID As Integer, ByRef DomId As Integer, ByRef UR As UserRec)

        UserName = String.Empty
        Try
            If ssn IsNot Nothing Then
                Dim obj As Object = ssn("UID")
                If obj IsNot Nothing Then
                    UID = CInt(obj)
                    Log4.Debug(String.Format("In GetUserFromSession pulling UID {0} from SID {1}", UID.ToString, ssn.SessionID))
                Else
                    Log4.Debug(String.Format("In GetUserFromSession no UID in SID {0}", ssn.SessionID))
                End If
                If UID <> 0 Then
                    Dim asof As Boolean
                    UR = UserRecGetByID(UID, ssn.SessionID, asof)
                    If UR IsNot Nothing Then
                        UserName = UR.Name
                        DomId = UR.domId
                    End If
                End If
                If String.IsNullOrWhiteSpace(UserName) Then
                    UserName = CStr(ssn("UserName"))
                    DomId = CInt(ssn("DomId"))
                End If
            End If
        Catch ex As Exception
            Log4.Info("Error in GetUserFromSession getting ssn or UID", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Decodes the timestamps stored under session key var and keeps those later than now minus
    ''' AppConfig.LkoutSetupSessWindow minutes, whichever key var names. With a 15-minute window at
    ''' 10:00, a failure at 09:50 is kept and one at 09:40 is dropped. A missing or blank value
    ''' gives an empty list.
    ''' </summary>
    Protected Friend Shared Function GetSessFailedTimes(var As String, ssn As HttpSessionState) As List(Of Date)
        Dim fail As New List(Of Date)

        Dim str As String = CStr(ssn(var))
        If Not String.IsNullOrWhiteSpace(str) Then
            Dim Times As New List(Of Date)
            String2Times(str, Times)
            Dim dt As DateTime = DateTime.Now
            Dim dtl As DateTime = dt.AddMinutes(-AppConfig.LkoutSetupSessWindow)

            For Each dat As DateTime In Times
                If dat > dtl Then
                    fail.Add(dat)
                End If
            Next
            Log4.Debug("GetSessFailedSetupTimes " & var & ": " & fail.Count.ToString & vbCrLf & String.Join(UserDataSepChr(0), fail) & vbCrLf & " SID: " & ssn.SessionID)
        Else
            Log4.Debug("GetSessFailedSetupTimes " & var & " was Nothing" & vbCrLf & " SID: " & ssn.SessionID)
        End If
        Return fail
    End Function

    ''' <summary>
    ''' Counts ActSQResetAttempt rows in the last LkoutResetUserWindow minutes. -1 signals that the
    ''' activity could not be read, which is distinct from a real count of 0.
    ''' </summary>
    Protected Friend Shared Function UserSQActivitySince(UID As Integer, pth As String) As Integer
        Dim rtn As Integer = -1
        Dim uas As List(Of udpUserActivitySince_Result) = GetUserActivitySince(UID, DateTime.Now.Subtract(TimeSpan.FromMinutes(AppConfig.LkoutResetUserWindow)), pth)

        If Not IsNothing(uas) Then
            rtn = 0
            For Each aur As udpUserActivitySince_Result In uas
                If aur.Code = ActCode.ActSQResetAttempt Then
                    rtn += 1
                End If
            Next
            Log4.Debug(String.Format("got User: {0} FailedSQCount {1}", UID, rtn))
        Else
            'this means that SetupUser couldn't get user activity back
            Log4.Debug("Didn't get user activity list so return -1")
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Registers a jQuery ready handler through ScriptManager, so the script also runs after an
    ''' UpdatePanel partial postback. It focuses and selects ctrlID1, then scrolls until the bottom
    ''' of ctrlID2 meets the bottom of the window. For example, top 900, outer height 100 and window
    ''' height 600 give scrollTop 400.
    ''' </summary>
    Protected Friend Shared Sub upnlSetFocusAndPosition(ByVal upnl As UpdatePanel, ByVal ctrlID1 As String, ByVal ctrlID2 As String)
        Dim sBuild As New StringBuilder(400)
        sBuild.Append("$(document).ready(function(){")
        sBuild.Append(" var dsct1 = $('#" & ctrlID1 & "');")
        sBuild.Append(" if (dsct1 == '') return;")
        sBuild.Append(" dsct1.focus();dsct1.select();")
        sBuild.Append(" var dsct2 = $('#" & ctrlID2 & "');")
        sBuild.Append(" if (dsct2 == '') return;")

        ' jQuery's offset() gives undefined for an element that is not found, and undefined ==
        ' null is true, so a missing second control falls through to focusing #hlTop.
        sBuild.Append(" var ofs = dsct2.offset();")
        sBuild.Append(" if (ofs == null) {")
        sBuild.Append("  var hl = $('#hlTop');")
        sBuild.Append("  hl.focus();")
        sBuild.Append(" }")
        sBuild.Append(" else ")
        sBuild.Append(" {")
        sBuild.Append("  var dsbt = ofs.top + dsct2.outerHeight(true);")
        sBuild.Append("  $(document).scrollTop(dsbt-$(window).height());")
        sBuild.Append(" }")
        sBuild.Append(" $(document).scrollLeft(0);")
        ' Selecting on focus, and cancelling the next mouseup once, keeps a click from clearing
        ' the selection that focus just made.
        sBuild.Append(" $('input[type=text]').on('focus',function()")
        sBuild.Append(" {")
        sBuild.Append("  $(this).select().mouseup(function(e)")
        sBuild.Append("  {")
        sBuild.Append("    e.preventDefault();")
        sBuild.Append("    $(this).unbind('mouseup');")
        sBuild.Append("  });")
        sBuild.Append(" });")
        sBuild.Append("});")
        ' The key is shared with upnlSetFocus. A second registration with the same type and key in
        ' one response is ignored, so whichever call registers first wins.
        ScriptManager.RegisterStartupScript(upnl, upnl.GetType, "upnlFocusAndScrollDown", sBuild.ToString, True)
        Log4.Debug(String.Format("Added script to focus to {0} and scroll to {1} for {2}", ctrlID1, ctrlID2, upnl.ClientID))
    End Sub

    ''' <summary>
    ''' Focus-only form of upnlSetFocusAndPosition, registered under the same type and key.
    ''' </summary>
    Protected Friend Shared Sub upnlSetFocus(ByVal upnl As UpdatePanel, ByVal ctrlID1 As String)
        Dim sBuild As New StringBuilder(400)
        sBuild.Append("$(document).ready(function(){")
        sBuild.Append(" var dsct1 = $('#" & ctrlID1 & "');")
        sBuild.Append(" if (dsct1 == '') return;")
        sBuild.Append(" dsct1.focus();dsct1.select();")
        sBuild.Append("});")
        ScriptManager.RegisterStartupScript(upnl, upnl.GetType, "upnlFocusAndScrollDown", sBuild.ToString, True)
        Log4.Debug(String.Format("Added script to focus to {0} for {1}", ctrlID1, upnl.ClientID))
    End Sub

    ''' <summary>
    ''' Page-level form for full postbacks. The script is registered through the page's
    ''' ClientScriptManager only if none is registered yet for this page type and key, so a second
    ''' call in the same request with other control IDs has no effect.
    ''' </summary>
    Protected Friend Shared Sub SetFocusAndPosition(ByRef pg As Page, ByVal pth As String, ByVal ctrlID1 As String, ByVal ctrlID2 As String)
        Dim csm As ClientScriptManager = pg.ClientScript
        Dim cstyp As Type = pg.GetType
        If Not csm.IsStartupScriptRegistered(cstyp, "FocusAndScrollDown") Then
            Dim sBuild As New StringBuilder(400)
            sBuild.Append("$(document).ready(function(){")
            sBuild.Append(" var dsct1 = $('#" & ctrlID1 & "');")
            sBuild.Append(" if (dsct1 == '') return;")
            sBuild.Append(" dsct1.focus();dsct1.select();")
            sBuild.Append(" var dsct2 = $('#" & ctrlID2 & "');")
            sBuild.Append(" if (dsct2 == '') return;")

            sBuild.Append(" var ofs = dsct2.offset();")
            sBuild.Append(" if (ofs == null) {")
            sBuild.Append("  var hl = $('#hlTop');")
            sBuild.Append("  hl.focus();")
            sBuild.Append(" }")
            sBuild.Append(" else ")
            sBuild.Append(" {")
            sBuild.Append("  var dsbt = ofs.top + dsct2.outerHeight(true);")
            sBuild.Append("  $(document).scrollTop(dsbt-$(window).height());")
            sBuild.Append(" }")
            sBuild.Append(" $(document).scrollLeft(0);")
            sBuild.Append(" $('input[type=text]').on('focus',function()")
            sBuild.Append(" {")
            sBuild.Append("  $(this).select().mouseup(function(e)")
            sBuild.Append("  {")
            sBuild.Append("    e.preventDefault();")
            sBuild.Append("    $(this).unbind('mouseup');")
            sBuild.Append("  });")
            sBuild.Append(" });")
            sBuild.Append("});")
            csm.RegisterStartupScript(cstyp, "FocusAndScrollDown", sBuild.ToString, True)
            Log4.Debug(String.Format("Added script to focus to {0} and scroll to {1} for page {2}", ctrlID1, ctrlID2, pth))
        End If
    End Sub

    ''' <summary>
    ''' Sixty-four digit characters; each character's index is the 6-bit value it stands for: a–z
    ''' are 0–25, A–Z 26–51, 0–9 52–61, _ is 62 and $ is 63.
    ''' </summary>
    Private Const str64 As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_$"

    ''' <summary>
    ''' Writes a number in base 64 with the least significant digit first. For example, 100 is 36 +
    ''' 1×64, so it becomes K (36) then b (1), giving Kb. Zero and negative numbers give an empty
    ''' string.
    ''' </summary>
    Private Shared Function To64Str(ByVal lng As Long) As String
        Dim rtn As New StringBuilder(200)
        While (lng > 0)
            Dim ltmp As Integer = CType((lng And &H3F), Integer)
            Dim cTmp As Char = str64(ltmp)
            rtn.Append(cTmp)
            lng = lng >> 6
        End While
        Return rtn.ToString
    End Function

    ''' <summary>
    ''' Reverse of To64Str: reads from the last character back, shifting six bits per character. For
    ''' Kb, b gives 1, then K gives 1×64 + 36 = 100. An empty string gives 0, and a character not in
    ''' str64 counts as -1.
    ''' </summary>
    Private Shared Function From64Str(str As String) As Long
        Dim rtn As Long
        For idx0 As Integer = str.Length - 1 To 0 Step -1
            Dim c1 As Char = str(idx0)
            Dim ltmp As Integer = str64.IndexOf(c1)
            rtn = rtn << 6
            rtn = rtn + ltmp
        Next
        Return rtn
    End Function
    Protected Friend Shared Function Times2String(ByVal times As List(Of DateTime)) As String
        Dim rtn As New StringBuilder(200)
        If times.Count > 0 Then
            For Each tim As DateTime In times
                ' Ticks divided by 10,000,000 are whole seconds from DateTime's zero point.
                ' Fractions of a second are dropped, so a time survives the round trip only to the
                ' second.
                rtn.Append(To64Str(tim.Ticks \ 10000000))
                rtn.Append(ValSepChr)
            Next
            ' Trims the separator written after the last entry. An empty list skips this and
            ' returns an empty string.
            rtn.Length -= 1
        End If

        Return rtn.ToString
    End Function
    ''' <summary>
    ''' Clears dts and refills it from a '|'-separated list. A part that decodes to a value too
    ''' large for a DateTime is logged and skipped. An empty str splits into one empty part, which
    ''' decodes to 0 and adds DateTime.MinValue.
    ''' </summary>
    Protected Friend Shared Sub String2Times(str As String, ByRef dts As List(Of DateTime))
        dts.Clear()
        Dim strs() As String = str.Split(ValSepChr)
        For Each str1 As String In strs
            Try
                dts.Add(New DateTime(From64Str(str1) * 10000000))
            Catch ex As Exception
                mLog4.Log4.Error(String.Format("In Gbl.String2Times bad value {1} in{0}{2}", vbCrLf, str1, str), ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Accepts blank input as valid, then checks each part split by AppConfig.EmailSepChrs. With no
    ''' AppConfig.EmailRegex, a part is valid if MailAddress can parse it. Otherwise each part must
    ''' match the regex, ignoring case, anywhere in the part unless the pattern is anchored. Text
    ''' ending in a separator leaves an empty last part, which MailAddress rejects.
    ''' </summary>
    Protected Friend Shared Function validateEmail(ByVal email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then
            Return True
        End If
        email = email.Trim

        Dim ters As String() = email.Split(AppConfig.EmailSepChrs)

        If String.IsNullOrWhiteSpace(AppConfig.EmailRegex) Then
            Try
                For Each ter As String In ters
                    Dim md As New System.Net.Mail.MailAddress(ter)
                Next
            Catch ex As Exception
                Return False
            End Try
        Else
            Dim rgx As New Regex(AppConfig.EmailRegex, RegexOptions.IgnoreCase)
            For Each ter As String In ters
                If Not rgx.IsMatch(ter) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' identifies the user by their netbios name or IPV4/IPV6 address as received
    ''' </summary>
    ''' <param name="request">http request</param>
    ''' <returns> a string formatted to act as an identifier</returns>
    Protected Friend Shared Function AccessedBy(request As HttpRequest) As String

        ' Gives REMOTE_ADDR:REMOTE_PORT, followed by a space and REMOTE_HOST when the host differs
        ' from the address. Address A, port P and host H give "A:P H"; when the host equals the
        ' address, the result is just "A:P".
        Dim rtn As String = request.ServerVariables("REMOTE_ADDR")
        Dim rmtPort As String = request.ServerVariables("REMOTE_PORT")
        Dim rmtHost As String = request.ServerVariables("REMOTE_HOST")
        If Not String.Equals(rtn, rmtHost, StringComparison.OrdinalIgnoreCase) Then
            rmtPort += " " & rmtHost
        End If
        rtn += ":" & rmtPort
        Return rtn
    End Function

    ''' <summary>
    ''' Like AccessedBy without the port: the address, plus the host name after a space when the two
    ''' differ.
    ''' </summary>
    Protected Friend Shared Function GetIPAddr(request As HttpRequest) As String
        Dim rtn As String = request.ServerVariables("REMOTE_ADDR")
        Dim rmtHost As String = request.ServerVariables("REMOTE_HOST")
        If Not String.Equals(rtn, rmtHost, StringComparison.OrdinalIgnoreCase) Then
            rtn += " " & rmtHost
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' An integer with no SessionStates member appears in the message as its number.
    ''' </summary>
    Protected Friend Shared Function ImpropSeq(sState As Integer, Request As HttpRequest) As String
        Dim sStateEnum As SessionStates = CType(sState, SessionStates)
        Return String.Format("Redirecting to ImproperSequence.aspx because a SessionState of {1} is invalid for page {2}{0}{0}Most-likely a user used their browser's Back button or History to access pages out of their proper sequence.{0}{0}(Accessed by {3})",
                             vbCrLf, sStateEnum.ToString, Request.Path, AccessedBy(Request))
    End Function

    ''' <summary>
    ''' log an exception of a page and redirect to ErrorPage.aspx
    ''' </summary>
    Protected Friend Shared Sub ErrorPage(pg As Page, ex As Exception)
        ' Passing False to Redirect skips Response.End and its ThreadAbortException.
        ' CompleteRequest then skips the rest of the pipeline, while the calling page's code keeps
        ' running after this returns.
        Log4.Error("ErrorPage for " & pg.Request.Path, ex)
        Dim url As String = MakeURLSecure("ErrorPage.aspx", pg.Request.Url)
        pg.Response.Redirect(url, False)
        Log4.Debug("Did Redirect to " & url & " so now CompleteRequest")
        HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' queue an alert e-mail to the user without waiting for it (see Email.QueueUserAlertEmail)
    ''' </summary>
    Protected Friend Shared Sub SendUserAlertEmail(emTo As String, emCc As String, emBcc As String, subj As String, dName As String, uName As String, msgBody As String, log4msgIdStr As String)
        Log4.Debug("SendUserAlertEmail " & log4msgIdStr)
        ' Both tokens are CancellationToken.None, so nothing can cancel the queued e-mail through
        ' them.
        Email.QueueUserAlertEmail(emTo, emCc, emBcc, subj, dName, uName, msgBody, log4msgIdStr, CancellationToken.None, CancellationToken.None)
    End Sub

    ''' <summary>
    ''' Returns the smaller of two values, ignoring values that are not positive. (5,3) gives 3,
    ''' (0,7) gives 7 and (-1,4) gives 4; when neither is positive, as in (-2,-5) or (0,0), the
    ''' result is 0.
    ''' </summary>
    Protected Friend Shared Function MinPositiveInteger(i1 As Integer, i2 As Integer) As Integer
        Dim rtn As Integer = Math.Min(i1, i2)
        If rtn <= 0 Then
            rtn = Math.Max(i1, i2)
        End If
        If rtn < 0 Then
            rtn = 0
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Searches depth-first, parent before children, and returns the first control whose full type
    ''' name equals tarTyp, such as System.Web.UI.WebControls.TextBox. A derived type's name does
    ''' not match.
    ''' </summary>
    Protected Friend Shared Function FindFirstControlRecursive(tarTyp As String, ctrl As Control) As Control
        Dim ctl As String = ctrl.GetType.ToString

        If ctl = tarTyp Then
            Return ctrl
        End If
        Dim tmp As Control
        For Each ctr As Control In ctrl.Controls
            tmp = FindFirstControlRecursive(tarTyp, ctr)
            If tmp IsNot Nothing Then
                Return tmp
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search by ID that, unlike Control.FindControl, descends through naming
    ''' containers. The root is checked first, and the first match in tree order wins.
    ''' </summary>
    Protected Friend Shared Function FindControlRecursive(rootControl As Control, controlID As String) As Control
        If rootControl.ID = controlID Then
            Return rootControl
        End If
        For Each controlToSearch As Control In rootControl.Controls
            Dim controlToReturn As Control
            controlToReturn = FindControlRecursive(controlToSearch, controlID)
            If controlToReturn IsNot Nothing Then
                Return controlToReturn
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Renames the file in its own folder to name + suffix + yyyyMMdd_HHmmss + '-' + counter +
    ''' extension. For example, motd.html with suffix _old becomes motd_old&lt;timestamp&gt;-3.html.
    ''' The counter keeps two renames in the same second apart. A failure, such as a name already
    ''' taken, is logged and not thrown.
    ''' </summary>
    Protected Friend Shared Sub RenameFile(filpath As String, suffix As String)
        Dim Mname As String = TraceHelper.GetMemberName
        Dim dt As DateTime = DateTime.Now
        Dim dtstr As String = dt.ToString("yyyyMMdd_HHmmss")
        Interlocked.Increment(iCounter)

        'the above ensures uniqueness
        'this section renames the file temporarily to filout
        Dim filout As String = Path.GetFileNameWithoutExtension(filpath) & suffix & dtstr & "-" & iCounter.ToString() & Path.GetExtension(filpath)

        Log4.Warn(String.Format("{0}: Renaming {1} to {2}  ", Mname, filpath, filout))
        Try
            My.Computer.FileSystem.RenameFile(filpath, filout)
        Catch ex As Exception
            Log4.Error(String.Format("{3}: Execption renaming file from {1} to {2}{0}", vbCrLf, filpath, filout, Mname), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a timeout for the file named in state. state must be a MotdData, or DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Private Shared Sub cbCancellationToken(state As Object)
        Dim Mname As String = TraceHelper.GetMemberName
        Dim md As MotdData = DirectCast(state, MotdData)
        Log4.Debug(Mname & ": Timeout for " & md.filpath)
    End Sub

    ''' <summary>
    ''' Logs every session key with its value converted by CStr; a missing value is logged as
    ''' "Nothing".
    ''' </summary>
    Public Shared Sub DumpSession(ssn As HttpSessionState)
        Log4.Debug("DumpSession item count: " & ssn.Keys.Count.ToString)
        Dim val As String = String.Empty
        Dim ky As String
        For Each ky In ssn.Keys
            val = CStr(ssn(ky))
            If val Is Nothing Then
                val = "Nothing"
            End If
            Log4.Debug(String.Format("DumpSession Key={0} Val={1}", ky, val))
        Next
    End Sub

    ''' <summary>
    ''' Logs each cached user's ID, additional e-mail and session IDs while holding the cache lock.
    ''' The count is read before the lock is taken.
    ''' </summary>
    Public Shared Sub dumpcache()
        Dim ur As UserRec = Nothing
        Dim tmp As String = "String Initialized"
        Try
            Log4.Debug(String.Format("dumpcache: Cache count {0}", URs.Count))
            SyncLock URs
                For Each ur In URs
                    Log4.Debug(String.Format("dumpcache: UID {0}", ur.UserID))
                    Log4.Debug(String.Format("dumpcache: EmailAddl {0}", ur.EmailAddl))
                    For Each tmp In ur.SessIDs
                        Log4.Debug(String.Format("dumpcache: SID {0}", tmp))
                    Next
                Next
            End SyncLock
        Catch ex As Exception
            Log4.Debug(String.Format("Exception occurred in dumpcache. Last ur was for UID: {1}{0}Last tmp was |{2}|", vbCrLf, ur.UserID, tmp), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs each cookie's name and value length, never the value itself.
    ''' </summary>
    Public Shared Sub CookiesPrint(ByVal intro As String, ByVal cookies As HttpCookieCollection)
        Log4.Debug(intro & " Cookies=" & cookies.Count.ToString)
        Dim cook As HttpCookie
        For i As Integer = 0 To cookies.Count - 1
            cook = cookies(i)
            Log4.Debug(i.ToString & ": Name=" & cook.Name)
            Log4.Debug(i.ToString & ": len=" & cook.Value.Length)
        Next
    End Sub

    ''' <summary>
    ''' collect ONLY the datasource and initial catalog from the connection string
    ''' database1Entities in the web.config file
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetWebConfigDataSource() As dbCSInfo
        ' Reads the Database1Entities connection string, pulls out the inner SQL Server string
        ' with ExtractSQLConnString, and keeps only the server and catalog. For example, provider
        ' connection string="data source=srv1;initial catalog=db1;…" gives DataSource srv1 and
        ' InitialCatalog db1.
        Dim rtn As dbCSInfo
        Dim cscSet As ConnectionStringSettingsCollection = System.Web.Configuration.WebConfigurationManager.ConnectionStrings

        Dim cs As ConnectionStringSettings = cscSet("Database1Entities")
        Dim conString As String = cs.ConnectionString
        Dim dbConnString As String = ExtractSQLConnString(conString)
        If String.IsNullOrWhiteSpace(dbConnString) Then
            Throw New ApplicationException(String.Format("In GetConnString: Error getting connection string{0}{0}Application will terminate", vbCrLf))
        End If
        Dim dbConnStringObj As New System.Data.SqlClient.SqlConnectionStringBuilder(dbConnString)
        rtn.DataSource = dbConnStringObj.DataSource
        rtn.InitialCatalog = dbConnStringObj.InitialCatalog
        Return rtn
    End Function

    Public Shared Sub FixConnString(pdbServer As String, pdbInitCat As String)
        ' Rewrites the server and catalog inside the Entity Framework connection string and stores
        ' the result in DB1EConnectionString for the database methods here. The configuration is
        ' opened but never saved, so web.config keeps its text.
        Dim cf As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~\")
        Dim cstrsSect As ConnectionStringsSection = cf.ConnectionStrings
        Dim cscSet As ConnectionStringSettingsCollection = cstrsSect.ConnectionStrings
        Dim cs As ConnectionStringSettings = cscSet("Database1Entities")
        Dim conString As String = cs.ConnectionString
        Dim dbConnString As String = ExtractSQLConnString(conString)
        If String.IsNullOrWhiteSpace(dbConnString) Then
            Throw New ApplicationException(String.Format("In FixConnString: Error adjusting connection string for dbServer=|{1}| initCat=|{2}|{0}{0}Application will terminate", vbCrLf, pdbServer, pdbInitCat))
        End If
        Dim newSQLConnstring As String = UpdateSQLConnString(dbConnString, pdbServer, pdbInitCat)
        ' Only the inner provider string is swapped; the metadata and provider parts of the outer
        ' string stay as they were.
        DB1EConnectionString = conString.Replace(dbConnString, newSQLConnstring)
    End Sub


    ''' <summary>
    ''' The greedy group runs to the last double quote in the string. In web.config these quotes are
    ''' written as &amp;quot;, which the configuration reader turns back into quote characters.
    ''' </summary>
    Public Shared Function ExtractSQLConnString(cs As String) As String
        Dim pat As String = "provider connection string=""(.+)"""
        Dim m As Match = Regex.Match(cs, pat, RegexOptions.IgnoreCase)
        Dim grps As GroupCollection = m.Groups
        If grps.Count <> 2 Then
            Throw New ApplicationException("Couldn't parse connection string - Application will exit")
        End If
        Return grps(1).Value
    End Function

    ''' <summary>
    ''' A blank catalog keeps the existing one, while the server is always replaced, even with an
    ''' empty value. The builder then re-emits every other key in its own format.
    ''' </summary>
    Public Shared Function UpdateSQLConnString(oldSQLcs As String, ByVal pdbServer As String, ByVal pdbInitCat As String) As String
        Dim scb As New System.Data.SqlClient.SqlConnectionStringBuilder(oldSQLcs)
        If Not String.IsNullOrWhiteSpace(pdbInitCat) Then
            scb.InitialCatalog = pdbInitCat
        End If
        scb.DataSource = pdbServer
        Return scb.ConnectionString
    End Function

    ''' <summary>
    ''' A value type, so the result of GetWebConfigDataSource is copied on return.
    ''' </summary>
    Public Structure dbCSInfo
        Public DataSource As String
        Public InitialCatalog As String
    End Structure

    ''' <summary>
    ''' One image entry; SSPR_MPHdrs and SSPR_MPFtrs each hold ten of these.
    ''' </summary>
    Public Structure MPImgInfo
        Public CustomFilename As String
        Public CustomFilenameMd5 As String
        Public SecuredFilename As String
    End Structure

    ''' <summary>
    ''' One entry of the AIs list; all fields are public and start as Nothing.
    ''' </summary>
    Public Class AddlInstnc
        Public Name As String
        Public dbServer As String
        Public Website As String
        Public dbInitialCatalog As String
        Public CentSvrcName As String
    End Class

    ''' <summary>
    ''' Page, file and request data bundled into one object, so it can be passed as the single state
    ''' argument, as cbCancellationToken receives it.
    ''' </summary>
    Public Class MotdData
        Public filpath As String
        Public pnl As Panel
        Public ifrm As HtmlIframe
        Public ifrmht As Integer
        Public ifrmscrl As String
        Public DbMd5Str As String
        Public filtxt As String = String.Empty
        Public newpage As String
        Public req As HttpRequest
    End Class

    ''' <summary>
    ''' The low six bits mirror ContextOptions (Negotiate 1 through ServerBind 32) and are kept by
    ''' COMask 63. Bits 6–8 (64, 128 and 256, together VCMask 448) hold the ValidateCredentials
    ''' options and are moved down by VCShift 6, so VCSSL 256 becomes 4, SecureSocketLayer.
    ''' </summary>
    <Flags>
    Public Enum ssprContextOptions
        Negotiate = 1
        SimpleBind = 2
        SSL = 4
        Signing = 8
        Sealing = 16
        ServerBind = 32
        VCNegotiate = 64
        VCSimpleBind = 128
        VCSSL = 256
        COMask = 63
        VCMask = 448
        VCShift = 6
    End Enum
End Class
