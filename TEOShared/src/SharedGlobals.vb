Imports System.IO

Public Module SharedGlobals
    Public Const m_addInId As Integer = 55
    Public Const m_section As String = "TimedEmailOrganizer" 'used to separate user preferences in the registry
    Public Const m_friendlyName As String = "Timed Email Organizer"
    ''' <summary>
    ''' Used as the registry app or section name for CurrentProfile, DisplayErrors and
    ''' AppDataFolder.
    ''' </summary>
    Public Const m_elnetoSection As String = "ElnetoSoftware"

    Public Const m_prefTimerGranularity As String = "TimerGranularity"
    Public Const m_prefTimerEnabled As String = "TimerEnabled"
    Public Const m_prefLateAfter As String = "LateAfter"
    Public Const m_prefLastTimeRun As String = "LastTimeRun"
    Public Const m_prefProcessingRules As String = "ProcessingRulesNow"
    Public Const m_prefEngineLastRanAt As String = "EngineLastRanAt"
    Public Const m_prefNotificationEmailSubject As String = "NotificationEmailSubject"
    Public Const m_prefNotificationEmailTo As String = "NotificationEmailTo"
    Public Const m_prefNotificationEmailToRecips As String = "NotificationEmailToRecips"
    Public Const m_prefSubjectLineEnabled As String = "EmailSubjectLineEnabled"
    Public Const m_prefSubjectLine As String = "EmailSubjectLine"
    Public Const m_prefEmailFromEnabled As String = "EmailFromEnabled"
    Public Const m_prefEmailFrom As String = "EmailFrom"
    Public Const m_prefBodyEnabled As String = "EmailBodyEnabled"
    Public Const m_prefBody As String = "EmailBody"
    Public Const m_prefAndOrSubject As String = "AndOrSubject"
    Public Const m_prefAndOrBody As String = "AndOrBody"
    Public Const m_prefFolderCount As String = "FolderCount"
    Public Const m_prefFolderName As String = "FolderName"
    Public Const m_prefFolderEntryId As String = "FolderEntryId"
    Public Const m_prefFolderStoreId As String = "FolderStoreId"
    Public Const m_prefGridEmailsWindowWidth As String = "GridEmailsWindowWidth"
    Public Const m_prefGridEmailsWindowHeight As String = "GridEmailsWindowHeight"
    Public Const m_prefWidthGridEmailsRuleName As String = "WidthGridEmailsRuleName"
    Public Const m_prefWidthGridEmailsFolderName As String = "WidthGridEmailsFolderName"
    Public Const m_prefWidthGridEmailsDate As String = "WidthGridEmailsDate"
    Public Const m_prefWidthGridEmailsFromTo As String = "WidthGridEmailsFromTo"
    Public Const m_prefWidthGridEmailsSubject As String = "WidthGridEmailsSubject"
    Public Const m_prefWidthGridEmailsActions As String = "WidthGridEmailsActions"
    Public Const m_prefGridRulesWindowWidth As String = "GridRulesWindowWidth"
    Public Const m_prefGridRulesWindowHeight As String = "GridRulesWindowHeight"
    Public Const m_prefWidthGridRulesOrder As String = "WidthGridRulesOrder"
    Public Const m_prefWidthGridRulesEnabled As String = "WidthGridRulesEnabled"
    Public Const m_prefWidthGridRulesName As String = "WidthGridRulesName"
    Public Const m_prefWidthGridRulesTag As String = "WidthGridRulesTag"
    Public Const m_prefWidthGridRulesFolderName As String = "WidthGridRulesFolderName"
    Public Const m_prefWidthGridRulesConditions As String = "WidthGridRulesConditions"
    Public Const m_prefWidthGridRulesActions As String = "WidthGridRulesActions"
    Public Const m_prefWidthGridRulesExceptions As String = "WidthGridRulesExceptions"
    Public Const m_prefGridRulesSortColumn As String = "GridRulesSortColumn"
    Public Const m_prefGridRulesSortFlags As String = "GridRulesSortFlags"
    Public Const m_prefOutgoingCopyWanted As String = "OutgoingCopyWanted"
    Public Const m_prefIncomingCopyWanted As String = "IncomingCopyWanted"
    Public Const m_prefReportWanted As String = "ReportWanted"
    Public Const m_prefDebugLogWanted As String = "DebugLogWanted"
    Public Const m_prefShowEngineWanted As String = "ShowEngineWanted"
    Public Const m_prefTimerCanSaveRules As String = "TimerCanSaveRules"
    Public Const m_prefRDOChosenProfile As String = "RDOChosenProfile" ' "Default" or a profile name
    Public Const m_prefRDOExchangeUserName As String = "RDOExchangeUserName"
    Public Const m_prefRDOExchangeMailboxServerName As String = "RDOExchangeMailboxServerName"
    Public Const m_prefRDOExchangeMailboxServerVersion As String = "RDOExchangeMailboxServerVersion"
    Public Const m_prefROHExchangeSMTPAddress As String = "ROHExchangeSMTPAddress"
    Public Const m_prefROHExchangeUserName As String = "ROHExchangeUserName"
    ''' <summary>
    ''' Holds the encrypted password; StartRDOSession decrypts it with CEncryption before the hosted
    ''' logon.
    ''' </summary>
    Public Const m_prefROHExchangePassword As String = "ROHExchangePassword"
    ''' <summary>
    ''' StartRDOSession tries the Exchange mailbox logon only for stored server versions with a
    ''' major number below this.
    ''' </summary>
    Public Const m_exchangeServer2013MajorVersion As Integer = 15
    Public Const m_prefBoundaryLength As String = "BoundaryLength"

    Public Const m_prefSavedFolderCount As String = "SavedFolderCount"
    Public Const m_prefSavedFolderEntryId As String = "SavedFolderEntryId"
    Public Const m_prefSavedFolderStoreId As String = "SavedFolderStoreId"
    Public Const m_prefSavedFolderName As String = "SavedFolderName"
    Public Const m_prefSavedFolderFullPathName As String = "SavedFolderFullPathName"

    Private m_AppTitle As String


    ''' <summary>
    ''' Returns True only when a process object comes back. A showCommand of 0 hides the window; any
    ''' other value shows it normally.
    ''' </summary>
    Function Execute(ByVal exeFile As String, ByVal showCommand As Integer) As Boolean
        ' consolidates common code to execute another assembly
        On Error GoTo ErrorHandler

        Dim retVal As Boolean = False
        Dim newProcess As Process
        Dim myStartInfo As ProcessStartInfo

        myStartInfo = New ProcessStartInfo()
        If showCommand = 0 Then
            myStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Else
            myStartInfo.WindowStyle = ProcessWindowStyle.Normal
        End If
        myStartInfo.Arguments = ""
        myStartInfo.FileName = exeFile
        myStartInfo.UseShellExecute = True
        myStartInfo.WorkingDirectory = My.Application.Info.DirectoryPath
        newProcess = Process.Start(myStartInfo)

        ' Process.Start returns Nothing when no new process was started, for example when an
        ' already running process takes the file.
        If newProcess Is Nothing Then
            WriteToLog("Execute", "Warning: Failed to start " + exeFile)
            Return retVal ' expected failure reason is that config file does not exist
        Else
            WriteToLog("Execute", "Started " + exeFile + " successfully")
            Return True
        End If

' Exceptions such as a missing file land here and return False.
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.Execute")
        YSUtil_MsgBox("Error occurred processing: " + exeFile, , "TimedEmailOrganizer.Execute")
        Return retVal

    End Function

    ''' <summary>
    ''' "&amp;" is replaced first so the "&amp;" of the entities added next is not escaped again:
    ''' "&lt;" becomes "&amp;lt;", not "&amp;amp;lt;". Quotes are left as they are.
    ''' </summary>
    Function XMLEncode(ByVal expression As String) As String
        Dim retval As String

        retval = expression
        retval = Replace(retval, "&", "&amp;")
        retval = Replace(retval, "<", "&lt;")
        retval = Replace(retval, ">", "&gt;")

        XMLEncode = retval
    End Function

    ''' <summary>
    ''' Only the three entities XMLEncode produces are replaced; others such as "&amp;quot;" stay as
    ''' they are.
    ''' </summary>
    Function XMLDecode(ByVal expression As String) As String
        Dim retval As String

        retval = expression
        retval = Replace(retval, "&amp;", "&")
        retval = Replace(retval, "&lt;", "<")
        retval = Replace(retval, "&gt;", ">")

        XMLDecode = retval
    End Function

    ''' <summary>
    ''' The message always goes to the log. The report file is written only when ReportWanted is on,
    ''' which it is by default.
    ''' </summary>
    Public Sub WriteToReport(ByVal msg As String, Optional ByVal appendWanted As Boolean = True)
        'this proc writes msg (with appropriate time-stamp) to our report file
        On Error GoTo ErrorHandler

        Dim myStreamWriter As StreamWriter
        Dim mustClose As Boolean
        Dim myDataFile As String

        WriteToLog("Report", msg)
        ' The stored text is converted to Boolean, so a value other than True or False raises an
        ' error and ends in the handler.
        If GetSetting(YSUtil_GetAppTitle(), m_section, m_prefReportWanted, "True") Then
            mustClose = False
            ' The file name is appended directly, so a stored AppDataFolder must end with "\".
            myDataFile = YSUtil_GetAppDataFolder(mustClose) & "Timed Email Organizer Report.txt"
            If appendWanted = False Then
                If My.Computer.FileSystem.FileExists(myDataFile) = True Then
                    My.Computer.FileSystem.DeleteFile(myDataFile)
                End If
            End If
            myStreamWriter = New StreamWriter(myDataFile, appendWanted) ' append lines to end of file
            ' Each line is the current date and time, a tab, then the message.
            myStreamWriter.WriteLine(Now() & vbTab & msg)
            myStreamWriter.Flush() ' clears all buffers
            myStreamWriter.Close() ' kill the object explicitly
            myStreamWriter = Nothing
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description & "; dataFile Path: " & myDataFile, , "TimedEmailOrganizer.WriteTodataFile")
        Err.Clear()

    End Sub


    ''' <summary>
    ''' Writes only when DebugLogWanted is set; it defaults to off.
    ''' </summary>
    Public Sub WriteToDebugLog(ByVal moduleName As String, ByVal message As String)
        ' writes message into the debug log.
        Dim debugging As Boolean = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefDebugLogWanted, "False")

        If debugging = True Then
            Dim debugLog As New CLog
            debugLog.SaveMessage(m_section, moduleName, message, False)
            debugLog = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Writes whatever the debug setting, unlike WriteToDebugLog.
    ''' </summary>
    Public Sub WriteToLog(ByVal moduleName As String, ByVal message As String)
        ' writes message into the log.
        Dim debugLog As New CLog


        debugLog.SaveMessage(m_section, moduleName, message, False)

        debugLog = Nothing

    End Sub
    Public Function YSUtil_GetAppTitle() As String
        ' this proc establishes the app name and returns it ...
        ' it goes into the registry the first time, but none of the subsequent times ...
        ' so, it only costs then to obtain the names of the app and the current profile ...
        ' drawback:  a user would have to exit and reenter the app if s/he changes profiles ...
        On Error GoTo ErrorHandler

        Dim myProfileName As String

        ' Trim makes a Nothing or blank title trigger the lookup, so a failure that leaves it
        ' blank is retried on the next call.
        If Trim(m_AppTitle) = "" Then
            ' we only need to go into Outlook the first time ...
            m_AppTitle = GetSetting(m_elnetoSection, m_elnetoSection, "CurrentProfile", m_elnetoSection)
            Dim mySession As Redemption.RDOSession
            mySession = CreateObject("SSOutlook.SSRDOSession")
            myProfileName = mySession.ProfileName
            If myProfileName <> "" Then
                m_AppTitle = "ElnetoSoftware - " & myProfileName
                SaveSetting(m_elnetoSection, m_elnetoSection, "CurrentProfile", m_AppTitle)
            End If
            mySession = Nothing
        End If

' Normal flow falls through this label too, so both paths return the cached title.
ErrorHandler:
        YSUtil_GetAppTitle = m_AppTitle
    End Function

    ''' <summary>
    ''' Always returns True. The argument is not changed despite ByRef.
    ''' </summary>
    Public Function YSUtil_SetAppTitle(ByRef newAppTitle As String) As Boolean
        ' this proc enables an outside process (e.g. Timer) to use the
        ' same AppTitle as the Milestone process has established ...
        ' We do not want to find it from outlook ... we need it as recently stored

        m_AppTitle = newAppTitle

        Return True
    End Function

    Public Sub YSUtil_MsgBox(ByRef msgPrompt As String, Optional ByRef msgButtons As MsgBoxResult = 0, Optional ByRef msgTitle As String = "")
        ' this proc will only do MsgBox if DisplayErrors is True in the registry

        If GetSetting(YSUtil_GetAppTitle(), m_elnetoSection, "DisplayErrors", False) = True Then
            MsgBox(msgPrompt, msgButtons, msgTitle)
        End If
        ' The message is logged whether or not a dialog was shown. DisplayErrors is read from the
        ' ElnetoSoftware section and defaults to off.
        Dim eh As New CLog
        eh.SaveMessage("ErrorHandler", msgTitle, msgPrompt, True)

        eh = Nothing
    End Sub

    ''' <summary>
    ''' Moves each label so that its right edge ends just left of the control that follows it (for
    ''' example a check box before its date picker), but never past its container's left edge. A
    ''' pair with a Nothing member is left alone.
    ''' </summary>
    Public Sub YSUtil_RightAlignment(ByVal label1 As System.Windows.Forms.Control, ByVal control1 As System.Windows.Forms.Control, _
                                     ByVal label2 As System.Windows.Forms.Control, ByVal control2 As System.Windows.Forms.Control)
        If label1 IsNot Nothing AndAlso control1 IsNot Nothing Then label1.Left = Math.Max(0, control1.Left - label1.Width - 4)
        If label2 IsNot Nothing AndAlso control2 IsNot Nothing Then label2.Left = Math.Max(0, control2.Left - label2.Width - 4)
    End Sub

    ''' <summary>
    ''' A stored AppDataFolder overrides the computed default, which is still worked out on every
    ''' call.
    ''' </summary>
    Public Function YSUtil_GetAppDataFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        YSUtil_GetAppDataFolder = GetSetting(YSUtil_GetAppTitle(), m_elnetoSection, "AppDataFolder", GetAppDataFolder(RawPathOnly))
    End Function
    ''' <summary>
    ''' Builds the Documents folder plus "Elneto Software\", e.g.
    ''' "C:\Users\&lt;user&gt;\Documents\Elneto Software\". RawPathOnly True leaves off only the
    ''' last part. Returns "C:\" on error.
    ''' </summary>
    Private Function GetAppDataFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        On Error GoTo ErrorHandler

        Dim myDefaultFolder As String = "C:\"

        Dim myUserDefault As String = GetUserDefaultFolder(False)

        If RawPathOnly = False Then
            Dim myHookupChar As String
            If Right(myUserDefault, 1) = "\" Then
                myHookupChar = ""
            Else
                myHookupChar = "\"
            End If
            myUserDefault = myUserDefault & myHookupChar & "Elneto Software\"
        End If
        Return myUserDefault

ErrorHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, , "GetAppDataFolder")
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "YSUtil.GetAppDataFolder")

        Return myDefaultFolder
    End Function

    ''' <summary>
    ''' RawPathOnly True returns the profile path as read from the environment, with no trailing "\"
    ''' added.
    ''' </summary>
    Public Function GetUserDefaultFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        On Error GoTo ErrorHandler

        Dim myDefaultFolder As String = "C:\"
        Dim myUserDefault As String ' fully-qualified path name
        Dim myHookupChar As String

        myUserDefault = Trim(Environ("UserProfile")) ' C:\Users\John Doe\
        If myUserDefault = "" Then ' GetSetting will not take a parameter with "" 
            ' Used when USERPROFILE is unset.
            myUserDefault = Environ("homedrive") & Environ("homepath")
        End If

        ' only append Documents\ or My Documents\ if RawPathOnly is false
        If RawPathOnly = False Then
            ' "Documents" is used when it exists. Otherwise "My Documents\" is appended without
            ' checking that it exists.
            If My.Computer.FileSystem.DirectoryExists(myUserDefault & "\" & "Documents") = True Then
                If Right(myUserDefault, 1) = "\" Then
                    myHookupChar = ""
                Else
                    myHookupChar = "\"
                End If
                myUserDefault = myUserDefault & myHookupChar & "Documents\"
            Else ' <= XP
                If Right(myUserDefault, 1) = "\" Then
                    myHookupChar = ""
                Else
                    myHookupChar = "\"
                End If
                myUserDefault = myUserDefault & myHookupChar & "My Documents\"
            End If
        End If
        Return myUserDefault

ErrorHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, , "GetUserDefaultFolder")
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "YSUtil.GetUserDefaultFolder")

        Return myDefaultFolder
    End Function

    ''' <summary>
    ''' Returns 1 when find matches any semicolon-separated entry of pattern. Returns 0 otherwise,
    ''' and also on any error, such as an invalid raw regex or a Nothing pattern.
    ''' </summary>
    Public Function YSUtil_Compare(ByRef find As String, ByRef pattern As String) As Integer
        On Error GoTo ErrorHandler

        Dim retval As Integer = 0
        Dim myPattern As String
        Dim sepChar As String

        ' to allow for handling of embedded commas (like in email addresses), we will use
        ' the semi-colon instead, simply by substituting a comma for a semi-colon
        myPattern = pattern
        If myPattern.StartsWith(".*") = False AndAlso _
            pattern.Contains(";") = False AndAlso _
            pattern.Contains(",") = True Then
            myPattern = Replace(pattern, ",", ";")
        End If

        sepChar = ";"
        Dim components() As String = Split(myPattern, sepChar, , CompareMethod.Text)

        Dim match As Boolean = False
        ' Trim turns a Nothing find into "". That can only match an empty entry, such as the one a
        ' trailing ";" leaves.
        Dim compareTo As String = Trim(find)
        Dim i As Integer
        For i = 0 To UBound(components)
            ' allow for user to specify partial matches
            Dim nextPattern As String = Trim(components(i))
            If nextPattern.Contains("*") Or _
                nextPattern.Contains("?") Then

                ' Entries starting with ".*" are used as regular expressions unchanged, so every
                ' other character in them keeps its regex meaning.
                If nextPattern.StartsWith(".*") Then
                Else
                    ' Wildcards become placeholders first so Regex.Escape leaves them alone while
                    ' it escapes dots and other metacharacters. For example, "*@x.com" ends up as
                    ' ".*@x\.com".
                    nextPattern = nextPattern.Replace("*", "~asterisk;")
                    nextPattern = nextPattern.Replace("?", "~questionMark;")
                    nextPattern = System.Text.RegularExpressions.Regex.Escape(nextPattern)
                    nextPattern = nextPattern.Replace("~asterisk;", ".*")
                    nextPattern = nextPattern.Replace("~questionMark;", ".")
                    ' Anchored, so the whole entry must match: "Bob*" is not found in "Jim Bobson".
                    nextPattern = "^" & nextPattern & "$"
                End If
                WriteToLog("YSUtil_Compare", "Comparing " & compareTo & " and " & nextPattern)
                Dim reg As New System.Text.RegularExpressions.Regex(nextPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If reg.IsMatch(compareTo) = True Then
                    match = True
                    reg = Nothing
                    Exit For
                End If
                reg = Nothing
            Else
                ' perform exact match when no wildcards provided
                If compareTo.Equals(nextPattern, StringComparison.OrdinalIgnoreCase) = True Then
                    match = True
                    Exit For
                End If
            End If
        Next

        If match = True Then
            retval = 1
        End If

        Return retval

' Any failure counts as no match.
ErrorHandler:
        retval = 0
        YSUtil_MsgBox("Error occurred comparing '" & find & "' and '" & pattern & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "YSUtil_Compare")
        Return retval

    End Function


    ''' <summary>
    ''' Tries the chosen profile first, then an Exchange mailbox logon, then a hosted Exchange logon
    ''' with stored credentials. The session is returned even when every logon failed, so callers
    ''' must check LoggedOn. Nothing comes back only when the session cannot be created or an
    ''' exception escapes.
    ''' </summary>
    Public Function StartRDOSession(ByVal caller As String) As Redemption.RDOSession
        Try
            Dim retval As Redemption.RDOSession = Nothing
            Dim mySession As Redemption.RDOSession

            Dim myExchangeServerVersion As String
            Dim myExchangeServerMajorVersion As Integer ' limited domain as a whole # 
            Dim myExchangeUserName As String
            Dim myExchangeServerName As String
            Dim myExchangeSMTPAddress As String

            Try
                retval = Nothing
                mySession = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
            Catch ex As System.Exception
                Dim msg1 As String = "Error occurred creating SSRDOSession in " & ex.Source & ": " & ex.Message
                YSUtil_MsgBox(msg1, , "TimedEmailOrganizer.StartRDOSession (from " & caller & ")")
                Dim msg2 As String = "More Information => StackTrace: " & Err.GetException().StackTrace
                YSUtil_MsgBox(msg2, MsgBoxResult.Ok, "TimedEmailOrganizer.StartRDOSession")

                Return retval
            End Try

            'Exiting one version of Outlook, then starting another version required MAPITimeoutShort to be set to False
            ' otherwise, the first accessing of mail will throw an exception, so get all mail out before that point happens
            mySession.MAPITimeoutShort = False



            ' logon to chosen profile, and if not specified, then to default - DO NOT SHOW 


            Dim preferredUser As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOChosenProfile, "")
            Dim realProfile As String
            ' "Default" and an unset preference both give an empty profile name, which Logon takes
            ' as the default profile.
            If preferredUser = "Default" Then
                realProfile = ""
            Else
                realProfile = preferredUser
            End If

            ' Attempt to logon using the stored profile

            mySession.Logon(realProfile, , , True)

            If mySession.LoggedOn = True Then
                WriteToLog("StartRDOSession", caller & " successfully logged on to '" & preferredUser & "'")
            Else
                WriteToLog("StartRDOSession", caller & " failed to logon to '" & preferredUser & "': " & Err.Description)

                ' Get the mailbox server and user name for the ROH profile
                myExchangeServerVersion = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeMailboxServerVersion, "")

                If myExchangeServerVersion <> "" Then
                    ' The first two characters become the major number, e.g. "14.03.0123" gives
                    ' 14. A one-character version throws, and the outer Catch returns Nothing.
                    myExchangeServerMajorVersion = myExchangeServerVersion.Substring(0, 2)
                End If
                ' With no stored version the major number stays 0, so the mailbox logon is tried.
                ' A version of 15 or higher goes straight to the hosted logon.
                If myExchangeServerMajorVersion < m_exchangeServer2013MajorVersion Then
                    myExchangeUserName = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeUserName, "")
                    myExchangeServerName = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeMailboxServerName, "")


                    ' ========== for Microsoft Exchange Server
                    ' Note that the name used by the profile may differ from return value of ProfileName method
                    ' The profile homeMDB will be used if the profile is Exchange automatic profile, the second parameter
                    ' will not be used then. The given server name will filter homeMDBs, only those mailboxes which lay on 
                    ' the given server will be shown and used in this case, so, only one mailbox will be shown in automode and 
                    ' two mailboxes (for specified and homeMDB profiles) will be shown in manual mode.
                    ' Note that userInstead of server name can be fully DNS name of the server 
                    mySession.LogonExchangeMailbox(myExchangeUserName, myExchangeServerName)
                    If mySession.LoggedOn = True Then
                        WriteToLog("StartRDOSession", caller & " successfully logged on to Exchange Server " & myExchangeServerName & ": " & myExchangeUserName)
                    Else
                        WriteToLog("StartRDOSession", caller & " failed to logon to Exchange Server " & myExchangeServerName & ": " & myExchangeUserName & " => " & Err.Description)
                        Err.Clear()
                    End If
                End If

                ' Reached after a failed mailbox logon, or when that step was skipped for a server
                ' version of 15 or higher.
                If mySession.LoggedOn = False Then
                    ' nope, try the hosted Exchange mailbox with the stored credentials
                    ' This procedure avoids the dialog box user name/profile screen, so is useful for scheduled tasks
                    myExchangeSMTPAddress = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangeSMTPAddress, "")
                    myExchangeUserName = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangeUserName, "")
                    Dim myEncryptedPassword As String
                    myEncryptedPassword = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangePassword, "")
                    Dim myPassword As String
                    Dim myEncryption As CEncryption

                    ' An empty stored password is passed on as an empty string without decrypting.
                    If myEncryptedPassword <> "" Then
                        myEncryption = New CEncryption
                        myEncryption.Section = caller ' in case an error occurs
                        myPassword = myEncryption.Decrypt(myEncryptedPassword)
                    Else
                        myPassword = ""
                    End If

                    mySession.LogonHostedExchangeMailbox(myExchangeSMTPAddress, myExchangeUserName, myPassword)

                    If mySession.LoggedOn = True Then
                        WriteToLog("StartRDOSession", caller & " successfully logged on (ROH) with " & myExchangeSMTPAddress & " as " & myExchangeUserName)
                    Else
                        WriteToLog("StartRDOSession", caller & " failed to logon (ROH) with " & myExchangeSMTPAddress & " as " & myExchangeUserName)
                        Err.Clear()
                    End If
                    myEncryption = Nothing
                End If
            End If
            ' Returned whatever the logon outcome.
            retval = mySession
            Return retval

        Catch ex As System.Exception
            Dim msg2 As String = "Error occurred creating SSRDOSession in " & ex.Source & ": " & ex.Message
            YSUtil_MsgBox(msg2, , "TimedEmailOrganizer.StartRDOSession (from " & caller & ")")
            Dim msg As String = "More Information => StackTrace: " & Err.GetException().StackTrace
            YSUtil_MsgBox(msg, MsgBoxResult.Ok, "TimedEmailOrganizer.StartRDOSession")

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the message or Nothing, so callers must check for Nothing. A failed lookup is
    ''' retried once, and Err is cleared so callers start clean.
    ''' </summary>
    Public Function FetchRDOMail(ByVal myRDOSession As Redemption.RDOSession, ByVal myEntryId As String) As Redemption.RDOMail
        On Error Resume Next

        Dim msg As Redemption.RDOMail = myRDOSession.GetMessageFromID(myEntryId)
        If msg Is Nothing Then
            WriteToLog("FetchRDOMail", "Error occurred fetching email: " & Err.Description)
            Err.Clear()
            msg = myRDOSession.GetMessageFromID(myEntryId)
            If msg Is Nothing Then
                WriteToLog("FetchRDOMail", "Retry failed.  EntryId: " & myEntryId)
            Else
                WriteToLog("FetchRDOMail", "Retry succeeded.  Continuing...")
            End If
        End If
        Err.Clear()
        Return msg
    End Function
End Module
