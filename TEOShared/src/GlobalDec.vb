Imports System.Runtime.CompilerServices
Imports Microsoft
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports System.IO.Stream
Imports System.IO.File


<Assembly: InternalsVisibleTo("VerifyEOS")>
<Assembly: InternalsVisibleTo("TimedEmailOrganizer")>
<Assembly: InternalsVisibleTo("PaperlessOffice")>
<Assembly: InternalsVisibleTo("CopyOptionDlg")>
<Assembly: InternalsVisibleTo("BackupName")>
<Assembly: CLSCompliant(True)>

''' <summary>
''' The module has no access modifier, so it is Friend, and other assemblies reach its members only
''' through the InternalsVisibleTo grants above.
''' </summary>
Module GlobalDec

    ''' <summary>
    ''' These are undo lookup results 0 through 3, a separate code set from UNDO_ACTION, which
    ''' starts at 1.
    ''' </summary>
    Public Const UNDO_NOTFOUND As Integer = 0
    Public Const UNDO_FOUNDBUTNOFILE As Integer = 1
    Public Const UNDO_FOUND As Integer = 2
    Public Const UNDO_FOUNDBUTFILEEXISTSDIFFERENT As Integer = 3

    ''' <summary>
    ''' Const values are copied into each referencing assembly at build time, so the assemblies
    ''' granted access must be rebuilt after any change.
    ''' </summary>
    Public Const sZip64FileName As String = "tvbze1.tzxcom"
    Public Const sZipExe As String = "Bite.exe"

    ''' <summary>
    ''' moved_back is 1, copied_back 2 and deleted 3, so 0, the default of an unset variable,
    ''' matches no member.
    ''' </summary>
    Public Enum UNDO_ACTION As Integer
        moved_back = 1
        copied_back
        deleted
    End Enum

    Public Const RULE_ITEM_NOT_FOUND As Integer = 0
    Public Const RULE_ITEM_FOUND As Integer = 1

    ''' <summary>
    ''' This is mutable module state shared by every caller in the process, and it stays 0 until
    ''' assigned.
    ''' </summary>
    Public m_warningDaysWanted As Integer

    ''' <summary>
    ''' The two visible codes share the value 0, while 1, 2 and 4 are distinct bits.
    ''' </summary>
    Public Const INSPECTOR_PANE_VISIBLE As Integer = 0
    Public Const RE_PANE_VISIBLE As Integer = 0
    Public Const RE_PANE_INVISIBLE As Integer = 1
    Public Const CHECK_FOR_INVALID_CHARS As Integer = 2
    Public Const NO_CHECK_FOR_INVALID_CHARS As Integer = 4
    Structure FolderStructure
        Public fullFolderPath As String
        'folder name
        Public FolderName As String

    End Structure

    Public Class EMAIL_ROOT_FOLDER_NAMES
        Public Const ARCHIVES As String = "Archives"
        Public Const INBOX As String = "Inbox"
        Public Const SENT_MAIL As String = "Sent Mail"
        Public Const DELETED_ITEMS As String = "Deleted Items"
        Public Const LOCAL_FAILURES As String = "Local Failures"
        Public Const SERVER_FAILURES As String = "Server Failures"
        Public Const SYNC_ISSUES As String = "Sync Issues"
        Public Const YS_FOLDERS As String = "YS_Folders"
        Public Const FOR_MAILER_DAEMON As String = "For Mailer Daemon"
    End Class

    ''' <summary>
    ''' After the two negative markers, members count up by one from NOT_A_SPECIAL_FOLDER, so
    ''' BEINGS_AT_ZERO is 1, NEXTYEARS_FOLDER 10 and GOOTA_END 34; inserting a member shifts every
    ''' later value.
    ''' </summary>
    Enum RULE_SPECIAL_FOLDERS

        'just a hack for DELETE_MY_EMAIL
        IS_DELETE_MY_EMAIL = -2
        'just a hack for any folder specified by custom text
        IS_CUSTOMTEXT = -1
        'names for special folders.
        NOT_A_SPECIAL_FOLDER = 0
        BEINGS_AT_ZERO
        FROM_DEFAULT_FOLDER
        TODAYS_FOLDER
        THISWEEKS_FOLDER
        THISMONTHS_FOLDER
        THISYEARS_FOLDER
        TOMORROWS_FOLDER
        NEXTWEEKS_FOLDER
        NEXTMONTHS_FOLDER
        NEXTYEARS_FOLDER

        'All of the above are actually folder names.  Place all of the email commands and alerts after the folder names.
        BLANK
        NEXTYEARS_SUBFOLDERS
        ''' <summary>
        ''' FIRST_COMMAND_ITEM (13) and LAST_COMMAND_ITEM (16) bracket ARCHIVE_EMAIL and
        ''' DELETE_MY_EMAIL, while ALERT through QUIT, 17 to 21, fall outside that range.
        ''' </summary>
        FIRST_COMMAND_ITEM

        ARCHIVE_EMAIL
        DELETE_MY_EMAIL
        LAST_COMMAND_ITEM

        ALERT
        GOTO_URL
        MOVE_TO_HIDDEN
        DO_MACRO
        QUIT

        BEGINNING_GOOTA
        'This section is to hold all beginning of year folders
        GOOTA_BASE_NAME
        ''' <summary>
        ''' Year y from 2010 to 2019 has the value GOOTA_BASE_NAME + 1 + (y - 2010), so 2015 gives
        ''' 23 + 1 + 5 = 29.
        ''' </summary>
        GOOTA2010
        GOOTA2011
        GOOTA2012
        GOOTA2013
        GOOTA2014
        GOOTA2015
        GOOTA2016
        GOOTA2017
        GOOTA2018
        GOOTA2019
        GOOTA_END
    End Enum
End Module
