Imports System.Text
Imports System.Xml
Imports System.IO


''' <summary>
''' Ordered collection of CTimedRule objects together with their XML persistence. It also tracks the
''' distinct monitored folders of all loaded rules and whether any rule asks to prompt for a folder.
''' After Load sorts the list, list order is execution order.
''' </summary>
Public Class CTimedRules
    ''' <summary>
    ''' Raised only from ExecuteAllRules, once for each rule in list order, before that rule's
    ''' Enabled flag is checked. The position arrives boxed as an Object holding the 1-based
    ''' Integer, so a handler must convert it before doing arithmetic such as showing i of Count.
    ''' RaiseEvent runs every handler to completion before the rule executes.
    ''' </summary>
    Public Event WorkingOnRule(ByVal ruleIndex As Object)
    ''' <summary>
    ''' Zero-based list. The public loops count from 1 and subtract 1 when indexing.
    ''' </summary>
    Private m_timedRules As New ArrayList()
    ''' <summary>
    ''' Filled while reading rules and not cleared by any member of this class, so it spans every
    ''' Load on the instance.
    ''' </summary>
    Private m_uniqueFoldersList As New CRDOFolders
    ''' <summary>
    ''' Starts False on each new instance. Only ReadFromXML ever sets it, when a loaded rule has
    ''' ActionPromptForFolderWanted set to True, and AnyRulesRequirePromptForFolder is its only
    ''' reader.
    ''' </summary>
    Private m_anyRulesRequirePromptForFolder As Boolean = False

#Region "Public methods"
    ''' <summary>
    ''' The count covers every rule held: those from all loads on this instance and those appended
    ''' through Add.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' With On Error GoTo, any runtime error in this getter jumps to the hell label. On
            ' success the Return on the next line leaves before the label, so the message never
            ' shows.
            On Error GoTo hell
            Return m_timedRules.Count

' The handler is reached only after an error. Return Nothing in an Integer property yields 0, so
' callers then see an empty collection.
hell:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Count")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Takes a zero-based index. An index out of range shows an error message and returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As CTimedRule
        Get
            ' The index is passed straight to the ArrayList with no range check of its own. For
            ' example, with three rules, Item(2) gives the last rule, while Item(3) or Item(-1)
            ' raises, shows the message and returns Nothing.
            On Error GoTo hell
            ' The ArrayList holds Object values, and the stored item is converted implicitly to
            ' CTimedRule on the way out.
            Return m_timedRules(index)

hell:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Item")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Appends at the end without checking ids or ExecutionOrder, so duplicate ids are accepted.
    ''' ExecuteAllRules runs rules in list order, so a rule added here runs last until the list is
    ''' sorted again by a load.
    ''' </summary>
    Public Function Add(ByVal timedRule As CTimedRule) As Boolean
        ' Add never touches m_uniqueFoldersList or m_anyRulesRequirePromptForFolder. Those are
        ' filled only while XML is read, so an appended rule's folders and prompt setting are not
        ' reflected in Folders or AnyRulesRequirePromptForFolder.
        On Error GoTo hell

        ' success stays False and is used only on the error path. The normal path returns True
        ' directly.
        Dim success As Boolean = False
        m_timedRules.Add(timedRule)
        Return True

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Add")
        Return success
    End Function

    ''' <summary>
    ''' Linear search that returns the first rule whose TimedRuleId matches, or Nothing when none
    ''' does. Ids are reassigned on every Save.
    ''' </summary>
    Public Function Find(ByVal timedRuleId As Integer) As CTimedRule
        ' On an empty list the loop body never runs and Nothing is returned. An error while
        ' reading a rule's id goes to the handler, which also returns Nothing.
        On Error GoTo hell

        Dim result As CTimedRule = Nothing
        Dim currentTimedRule As CTimedRule
        ' The loop counts from 1 and indexes with i - 1. For example, with ids 4, 2, 4 stored,
        ' Find(4) stops at position 0 and returns that rule, and the later rule with id 4 is never
        ' reached.
        For i As Integer = 1 To m_timedRules.Count
            currentTimedRule = m_timedRules(i - 1)
            If timedRuleId = currentTimedRule.TimedRuleId Then
                Return currentTimedRule
            End If
            ' Clearing the local only drops this reference. The rule stays in the list unchanged.
            currentTimedRule = Nothing
        Next i

        Return result

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Find")
        Return result
    End Function

    ''' <summary>
    ''' Removes only the first rule with a matching id and returns True, or returns False when none
    ''' matches. The remaining rules keep their ids until the next Save renumbers them.
    ''' </summary>
    Public Function Remove(ByVal timedRuleId As Integer) As Boolean
        ' An error raised during the search or the removal lands in the handler, which returns
        ' False. The caller then cannot tell it from a simple miss.
        On Error GoTo hell

        Dim success As Boolean = False

        ' The attempt is logged before the search, so the log shows every request, including those
        ' that find nothing.
        WriteToLog("CTimedRules.Remove", "Attempting to remove timed rule " & timedRuleId)

        Dim currentTimedRule As CTimedRule
        ' Returning right after RemoveAt means the loop never continues over positions that have
        ' shifted down. For example, with ids 5, 6, 5, Remove(5) removes position 0 and leaves 6,
        ' 5.
        For i As Integer = 1 To m_timedRules.Count
            currentTimedRule = m_timedRules(i - 1)

            If timedRuleId = currentTimedRule.TimedRuleId Then
                m_timedRules.RemoveAt(i - 1)
                ' The logged position is the zero-based index i - 1. The new Count is read after
                ' the removal, so it is one less than before.
                WriteToLog("CTimedRules.Remove", "Removing timed rule " & timedRuleId & " which is number " & i - 1 & "; New .Count: " & m_timedRules.Count)
                Return True
            End If
            currentTimedRule = Nothing
        Next i

        Return success

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Remove")
        Return success
    End Function

    ''' <summary>
    ''' Loads rules from fullPath, or from the per-profile file when fullPath is empty. The profile
    ''' name comes from the RDOChosenProfile setting and defaults to Default. Nothing here clears
    ''' the current list or the folder list first, so each call adds to what the instance already
    ''' holds.
    ''' </summary>
    Public Function Load(Optional ByVal fullPath As String = "") As Boolean
        ' The same path rule appears in Save. The two must produce identical strings, or rules
        ' saved under one profile are not found when loading.
        Dim path As String
        If fullPath = "" Then
            ' GetSetting reads the per-user Visual Basic settings store under the app title and
            ' section TimedEmailOrganizer. Default is used only when no RDOChosenProfile value is
            ' stored.
            Dim profileName As String = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "RDOChosenProfile", "Default")
            ' No separator is inserted between the folder string and the file name, so the folder
            ' is used exactly as YSUtil_GetAppDataFolder returns it. A profile named Work gives a
            ' name ending in "TimedEmailOrganizerRules - Work.xml".
            path = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & profileName & ".xml"
        Else
            path = fullPath
        End If

        ' The result is False both for a missing file and for a read that stopped partway. In the
        ' second case, rules read before the failure are already in the list.
        Return LoadXMLFile(path)
    End Function

    ''' <summary>
    ''' Returns False without reading when the path is empty or the file does not exist. A missing
    ''' file leaves the list unchanged, and the first Save to that path creates it.
    ''' </summary>
    Private Function LoadXMLFile(Optional ByVal fullPath As String = "") As Boolean
        ' Errors from the file check, from opening the file and from ReadToEnd go to the handler
        ' below. Errors inside ReadFromXML are handled there and come back only as a False result.
        On Error GoTo hell

        ' success stays False for an empty path and for a missing file, so Load reports False in
        ' both cases.
        Dim success As Boolean = False

        If fullPath <> "" Then
            ' FileExists returns False rather than raising for an unreadable or malformed path, so
            ' those cases take the missing-file branch.
            If My.Computer.FileSystem.FileExists(fullPath) Then
                WriteToLog("LoadXMLFile", "Fetching file from " & fullPath)
                ' StreamReader honours a byte order mark and otherwise reads the file as UTF-8.
                Dim sr As New StreamReader(fullPath)
                ' The whole file is read into one string before parsing, because ReadFromXML takes
                ' text rather than a stream.
                Dim xmlrulesString As String = sr.ReadToEnd

                ' ReadFromXML appends to m_timedRules and re-sorts the whole list. Rules already
                ' held by this instance are mixed in with the new ones by ExecutionOrder.
                success = ReadFromXML(xmlrulesString)
                ' The count logged is the size of the whole list after this load, so it includes
                ' rules held before the call. It is not just the number read from this file.
                WriteToLog("LoadXMLFile", "Read " & m_timedRules.Count & " rules successfully: " & success)

                ' The reader is closed only after parsing finishes, so the file stays open while
                ' ReadFromXML runs.
                sr.Close()
                sr.Dispose()
                sr = Nothing
            Else
                ' Nothing is written here; only a log line is made. The return value stays False,
                ' so a first run with no rules file reports False.
                WriteToLog("LoadXMLFile", "Creating file: " & fullPath)
            End If
        End If
        Return success

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.LoadXMLFile")
        ' Returning the function's own name returns its implicit result variable. Nothing in this
        ' method assigns that variable, so the error path yields False.
        Return LoadXMLFile
    End Function

    Public Function Folders() As CRDOFolders
        ' The folder list built across all loads on this instance. It holds each monitored folder
        ' once, as judged by CRDOFolders.Find, and copy-to and move-to folders are never added to
        ' it.
        Return m_uniqueFoldersList
    End Function

    Public Function AnyRulesRequirePromptForFolder() As Boolean
        ' True once any loaded rule had ActionPromptForFolderWanted set, whether or not that rule
        ' is enabled. Rules appended through Add never change it.
        Return m_anyRulesRequirePromptForFolder
    End Function
    ''' <summary>
    ''' Builds rules from the XML text by reading each rule's children strictly by position, not by
    ''' element name. The element order here must match what CTimedRule.ToXML writes: inserting or
    ''' moving a required element shifts every later read onto the wrong node. Returns True only
    ''' when the whole document is read. On any error it shows the last step label and returns
    ''' False.
    ''' </summary>
    Private Function ReadFromXML(ByVal xmlString As String) As Boolean
        On Error GoTo hell

        ' The normal end returns True directly, so this value is seen only when the handler runs.
        Dim success As Boolean = False

        ' line records the last step reached, so the error message can say where reading stopped.
        ' The values are step labels, not source line numbers.
        Dim line As Integer = 2
        ' The document is parsed from the string that LoadXMLFile read. Any encoding declaration
        ' inside the text therefore has no effect on how the bytes were decoded.
        Dim xmlDocument As New XmlDocument
        ' With no resolver set, LoadXml does not fetch external DTDs or entities referenced by the
        ' rules file.
        xmlDocument.XmlResolver = Nothing
        ' Malformed XML raises here, with the step label still at 2, and the list is left as it
        ' was.
        xmlDocument.LoadXml(xmlString)

        line = 4
        ' Only the first TimedRules element is used. If the document has none, Item(0) gives
        ' Nothing and the next line raises, so the load fails and returns False.
        Dim timedRulesTagList As XmlNodeList = xmlDocument.GetElementsByTagName("TimedRules")
        ' GetElementsByTagName searches the whole tree. The first TimedRules element in document
        ' order is used, even if it is nested deeper than the root.
        Dim timedRulesTagNode As XmlNode = timedRulesTagList.Item(0)
        ' ChildNodes includes every kind of child node, not only elements. An XML comment placed
        ' between rules would be taken as a rule, and its missing children make the first
        ' positional read raise.
        Dim timedRuleNodes As XmlNodeList = timedRulesTagNode.ChildNodes
        ' Only the locals are cleared. timedRuleNodes was already taken from the node and stays
        ' usable.
        timedRulesTagNode = Nothing
        timedRulesTagList = Nothing

        Dim fileVersion As String

        ' Each pass reads one child. A failure in any rule ends the whole loop, so rules that come
        ' later in the file are not read either.
        line = 6
        ' Every child of TimedRules other than FileVersion is read as a rule. LoadXml drops
        ' whitespace-only text between elements by default, so indentation in the file does not
        ' create extra nodes here.
        For i As Integer = 1 To timedRuleNodes.Count
            WriteToDebugLog("ReadFromXML", "Reading timedRule " & i & " of " & timedRuleNodes.Count)

            line = 8
            ' XmlNodeList.Item returns Nothing for an index past the end rather than raising, so
            ' any error comes from the first member access on the result.
            Dim timedRuleNode As XmlNode = timedRuleNodes.Item(i - 1)
            WriteToDebugLog("ReadFromXML", "Node.nodename: " & timedRuleNode.Name)
            ' FileVersion is recognised by name wherever it sits among the rules, and it is not
            ' turned into a rule.
            If timedRuleNode.Name = "FileVersion" Then
                ' ChildNodes(0) is the element's text node. An empty FileVersion element has none,
                ' so this read raises and the load fails.
                fileVersion = timedRuleNode.ChildNodes(0).InnerText
            ElseIf Not timedRuleNode.ChildNodes Is Nothing Then
                ' A fresh rule for each element. Fields whose element text is empty keep the
                ' values this constructor gives them.
                Dim newTimedRule As New CTimedRule
                ' index walks the rule element's children in a fixed order: id, name, enabled,
                ' execution order, tag, three dates, monitored folders, condition, action,
                ' exception. After the exception it is 12, and any further children are never
                ' read.
                Dim index As Integer = 0
                Dim node As XmlNode

                line = 10
                ' If the rule element has too few children, ChildNodes(index) is Nothing and
                ' node.Name in the log call raises. The step label then shows which field was
                ' missing.
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                ' The id is converted implicitly from text. Save renumbers ids to list positions,
                ' so the stored value matters only until the next save.
                newTimedRule.TimedRuleId = node.InnerText
                node = Nothing

                line = 100
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                ' The parser has already resolved the standard XML entities in InnerText.
                ' XMLDecode is applied to that resolved text.
                newTimedRule.Name = XMLDecode(node.InnerText)
                node = Nothing

                line = 200
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                ' Empty text keeps the value CTimedRule starts with. Any other text must convert
                ' with CBool, such as True or False, or the whole load fails.
                If node.InnerText <> "" Then newTimedRule.Enabled = CBool(node.InnerText)
                node = Nothing

                line = 300
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                ' Unlike the flags, ExecutionOrder has no empty check. An empty or non-numeric
                ' value raises and fails the load. This value drives the sort at the end.
                newTimedRule.ExecutionOrder = CInt(node.InnerText)
                node = Nothing

                line = 400
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                ' Tag is assigned even when empty, unlike the Boolean fields, which keep their
                ' defaults on empty text.
                newTimedRule.Tag = XMLDecode(node.InnerText)
                node = Nothing

                line = 410
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                Dim strTmp As String = XMLDecode(node.InnerText)
                ' CDate parses with the current culture settings, so stored dates must be in a
                ' form the running culture accepts. Empty text means no date is set.
                If strTmp <> "" Then newTimedRule.DateCreated = CDate(strTmp)
                node = Nothing

                line = 420
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                strTmp = XMLDecode(node.InnerText)
                ' The same rule as for DateCreated applies: empty text leaves the date unset, and
                ' other text must parse in the running culture.
                If strTmp <> "" Then newTimedRule.DateModified = CDate(strTmp)
                node = Nothing

                line = 430
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": " & node.InnerText)
                strTmp = XMLDecode(node.InnerText)
                ' The same rule applies here as for the two dates above.
                If strTmp <> "" Then newTimedRule.DateLastUsed = CDate(strTmp)
                node = Nothing

                line = 500
                node = timedRuleNode.ChildNodes(index)
                index += 1
                ' Each rule gets its own folder collection, filled only from this element.
                Dim newFolders As New CRDOFolders
                Dim j As Integer
                ' The folder element's children are taken as folders with no name check. Every
                ' child must be an element with at least two attributes, or reading the attributes
                ' raises.
                Dim subnodeList As XmlNodeList = node.ChildNodes
                WriteToDebugLog("ReadFromXML", node.Name & ": " & subnodeList.Count & " folders")
                ' A folder element with no children gives the rule an empty folder list rather
                ' than failing.
                For j = 0 To subnodeList.Count - 1
                    Dim newFolder As New CRDOFolder
                    Dim subnode As XmlNode = subnodeList.Item(j)
                    ' Attributes are taken by position, not by name: the first is the entry id and
                    ' the second is the store id. Both are used as they stand, while the path goes
                    ' through XMLDecode.
                    newFolder.EntryId = subnode.Attributes.Item(0).InnerText
                    newFolder.StoreId = subnode.Attributes.Item(1).InnerText
                    ' InnerText of the folder element gives the path. Entry id and store id come
                    ' only from its attributes.
                    newFolder.FullPathName = XMLDecode(subnode.InnerText)

                    WriteToDebugLog("ReadFromXML", "Folder " & j + 1 & ": " & newFolder.FullPathName)

                    ' The folder goes into the rule's list every time, even if it is already in
                    ' the shared unique list.
                    newFolders.Add(newFolder)
                    'Mapping unique folders to timed rules:
                    Dim folderFound As Boolean = m_uniqueFoldersList.Find(newFolder)
                    WriteToDebugLog("ReadFromXML", "Folder " & newFolder.FullPathName & " found (for mapping): " & folderFound)
                    If Not folderFound Then
                        m_uniqueFoldersList.Add(newFolder)
                    End If
                    subnode = Nothing
                    newFolder = Nothing
                Next j
                ' The rule's list replaces whatever MonitoredFolderList held from the constructor,
                ' even when the list is empty.
                newTimedRule.MonitoredFolderList = newFolders

                line = 600
                ' The condition element. Its children are read by position through subindex, in
                ' the same way the rule's children are read through index.
                node = timedRuleNode.ChildNodes(index)
                index += 1
                Dim subSubnode As XmlNode
                Dim subindex As Integer = 0
                WriteToDebugLog("ReadFromXML", node.Name & ": ")
                Dim conditionNodeArr As XmlNodeList = node.ChildNodes
                ' Clearing node is safe because conditionNodeArr keeps its own reference to the
                ' children.
                node = Nothing

                line = 620
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' As with the rule's flags, empty text keeps the default, and any other text must
                ' convert with CBool or the load fails.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.AgeWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 640
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Age has no empty check. The text is assigned as it stands, and the property's
                ' own conversion decides what empty text does.
                newTimedRule.Condition.Age = subSubnode.InnerText
                subSubnode = Nothing

                line = 660
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Enum.Parse accepts a DateInterval member name, such as Day, or its numeric value
                ' as text, and the name match is case-sensitive. The parsed value is stored as an
                ' Integer.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.AgeUnits = CInt([Enum].Parse(GetType(DateInterval), subSubnode.InnerText))
                subSubnode = Nothing

                line = 680
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' The wanted flags and their values are separate elements, so the order here must
                ' follow the element pairs as written.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.SubjectWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 700
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Subject is assigned even when empty, so an empty element clears any default
                ' text.
                newTimedRule.Condition.Subject = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 720
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.BodyWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 740
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                newTimedRule.Condition.Body = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 760
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.EmailFromWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 780
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                ' A new CRDORecipients is created for each recipient field below, so no two fields
                ' share a list.
                Dim newRecipientList As New CRDORecipients
                Dim recipientNodeArr As XmlNodeList = subSubnode.ChildNodes
                ' Recipient elements are read like folders, by attribute position, so each child
                ' needs at least three attributes.
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                ' No recipient children gives an empty CRDORecipients, which is still assigned to
                ' the condition.
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    ' Recipient attributes are taken by position: email address, address type,
                    ' then address entry id. The entry id is used as it stands, while the other
                    ' two and the display name go through XMLDecode.
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k
                ' The list is assigned even when it is empty, which replaces the condition's
                ' initial EmailFrom.
                newTimedRule.Condition.EmailFrom = newRecipientList

                line = 800
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' This step label repeats the one the optional type element uses next, so an error
                ' reported at 800 can come from either read.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.EmailToOrCCWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 800
                ' ConditionEmailToOrCCType is optional. When it is absent, subindex stays put and
                ' the node just fetched is read again below as the To/CC recipient list.
                subSubnode = conditionNodeArr.Item(subindex)
                If subSubnode.Name = "ConditionEmailToOrCCType" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Condition.EmailToOrCCType = subSubnode.InnerText
                    subSubnode = Nothing
                End If

                line = 820
                ' With the type element present, this reads the node after it. Without it, this
                ' re-reads the node fetched above. Either way subindex ends one past the To/CC
                ' list, so the later reads stay aligned.
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                ' A fresh list, so the EmailFrom list assigned above is not reused for To/CC.
                newRecipientList = New CRDORecipients
                recipientNodeArr = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k
                newTimedRule.Condition.EmailToOrCC = newRecipientList

                line = 840
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' After the two optional-aware steps above, the remaining condition fields are all
                ' required and read by position.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.EmailSentOnBehalfOfWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 860
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                newRecipientList = New CRDORecipients
                recipientNodeArr = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k
                ' The sent-on-behalf-of list is assigned unconditionally, like the other condition
                ' recipient lists.
                newTimedRule.Condition.EmailSentOnBehalfOf = newRecipientList


                line = 880
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.AttachmentNameWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 900
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' AttachmentName is assigned even when empty, like Subject and Body.
                newTimedRule.Condition.AttachmentName = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 920
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.HasAttachmentsWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 940
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.UnreadWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 960
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.Unread = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 980
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.RepliedToWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1000
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.RepliedTo = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1020
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.LastModificationTimeWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1040
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagStatusWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1060
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' FlagStatus text must be an integer; CInt on other text raises and fails the
                ' load.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagStatus = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1080
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateOverWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1100
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' CInt also rounds a decimal value, so 2.5 becomes 2 under banker's rounding
                ' rather than raising.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateOverAge = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1120
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Enum.Parse returns an Object. Here it is assigned without CInt, so the
                ' conversion is left to the property's type.
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateOverAgeUnits = [Enum].Parse(GetType(DateInterval), subSubnode.InnerText)
                subSubnode = Nothing

                line = 1140
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateUnderWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1160
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateUnderAge = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1180
                subSubnode = conditionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Condition.FlagDueDateUnderAgeUnits = [Enum].Parse(GetType(DateInterval), subSubnode.InnerText)
                subSubnode = Nothing


                line = 2000
                ' The action element is the eleventh child of the rule.
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": ")
                Dim actionNodeArr As XmlNodeList = node.ChildNodes
                ' subindex is reset so the action list is read from its first child. The
                ' condition's final position is no longer needed.
                subindex = 0
                node = Nothing

                line = 2040
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' The action section starts with category settings, read by position and required.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.CategoryChangeWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2050
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Unlike the condition's Subject, an empty CategoryName keeps the action's default
                ' instead of being cleared.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.CategoryName = XMLDecode(subSubnode.InnerText)

                line = 2100
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.ClearAllCategoriesWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2300
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.CopyToFoldersWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                ' Copy-to folders are read the same way as monitored folders but are not added to
                ' m_uniqueFoldersList.
                line = 2350
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                ' A fresh collection, so the copy-to folders are not shared with the monitored
                ' folders or with the move-to folders.
                newFolders = New CRDOFolders
                subnodeList = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subnodeList.Count & " folders")
                ' Folder children here have the same attribute layout as the monitored folders:
                ' entry id first, store id second.
                For j = 0 To subnodeList.Count - 1
                    Dim newFolder As New CRDOFolder
                    Dim subnode As XmlNode = subnodeList.Item(j)
                    newFolder.EntryId = subnode.Attributes.Item(0).InnerText
                    newFolder.StoreId = subnode.Attributes.Item(1).InnerText
                    newFolder.FullPathName = XMLDecode(subnode.InnerText)

                    WriteToDebugLog("ReadFromXML", "Folder " & j + 1 & ": " & newFolder.FullPathName)

                    newFolders.Add(newFolder)
                    subnode = Nothing
                    newFolder = Nothing
                Next j
                ' Assigned even when empty, replacing the action's initial CopyToFolders.
                newTimedRule.Action.CopyToFolders = newFolders

                line = 2400
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & i & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.MoveToFoldersWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2450
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                ' Move-to folders get their own new collection and, like copy-to folders, stay out
                ' of the unique folder list.
                newFolders = New CRDOFolders
                subnodeList = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subnodeList.Count & " folders")
                For j = 0 To subnodeList.Count - 1
                    Dim newFolder As New CRDOFolder
                    Dim subnode As XmlNode = subnodeList.Item(j)
                    newFolder.EntryId = subnode.Attributes.Item(0).InnerText
                    newFolder.StoreId = subnode.Attributes.Item(1).InnerText
                    newFolder.FullPathName = XMLDecode(subnode.InnerText)

                    WriteToDebugLog("ReadFromXML", "Folder " & j + 1 & ": " & newFolder.FullPathName)

                    newFolders.Add(newFolder)
                    subnode = Nothing
                    newFolder = Nothing
                Next j
                ' After this, the action reader switches to optional, name-checked elements.
                newTimedRule.Action.MoveToFolders = newFolders

                line = 2480
                ' The elements checked by name from here on are optional. When the name does not
                ' match, subindex is not advanced, so the same node is offered to the next check.
                ' A file without some of these elements still loads, as long as the ones present
                ' keep their relative order.
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionPromptForFolderWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then
                        newTimedRule.Action.PromptForFolderWanted = CBool(subSubnode.InnerText)
                        ' This field is only ever set to True here and is never cleared. It is set
                        ' even for disabled rules, and it stays set across further loads on the
                        ' same instance.
                        If newTimedRule.Action.PromptForFolderWanted Then m_anyRulesRequirePromptForFolder = True
                    End If
                End If
                subSubnode = Nothing

                line = 2500
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionDeleteWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    ' Each optional element advances subindex only when its name matches. A
                    ' misspelled element therefore stays in place and is offered to every later
                    ' check.
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.DeleteWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2550
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionPermanentlyDeleteWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.PermanentlyDeleteWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2552
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ForwardWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2554
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardTo" Then
                    subindex += 1
                    ' A recipient list is built only when the element is present. When it is
                    ' absent, ForwardTo keeps whatever CTimedRule gave it.
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    ' The new list replaces the action's ForwardTo.
                    newTimedRule.Action.ForwardTo = newRecipients
                    ' Only the local is cleared. The action still holds the list.
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2556
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardCC" Then
                    subindex += 1
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    ' ForwardCC follows the same rule as ForwardTo: it is replaced only when the
                    ' element exists.
                    newTimedRule.Action.ForwardCC = newRecipients
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2558
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardBCC" Then
                    subindex += 1
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    ' ForwardBCC is filled the same way, so a file can carry any subset of the
                    ' three forward lists as long as they keep this order.
                    newTimedRule.Action.ForwardBCC = newRecipients
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2560
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ForwardAsAttachmentWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2562
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentTo" Then
                    subindex += 1
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    ' The forward-as-attachment lists follow the same optional pattern as the
                    ' plain forward lists above.
                    newTimedRule.Action.ForwardAsAttachmentTo = newRecipients
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2564
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentCC" Then
                    subindex += 1
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    newTimedRule.Action.ForwardAsAttachmentCC = newRecipients
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2566
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentBCC" Then
                    subindex += 1
                    Dim newRecipients As New CRDORecipients
                    recipientNodeArr = subSubnode.ChildNodes
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                    For k As Integer = 0 To recipientNodeArr.Count - 1
                        Dim newRecipient As New CRDORecipient
                        Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                        newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                        newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                        newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                        newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                        WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                        newRecipients.Add(newRecipient)
                        recipientNode = Nothing
                        newRecipient = Nothing
                    Next k
                    newTimedRule.Action.ForwardAsAttachmentBCC = newRecipients
                    newRecipients = Nothing
                End If
                subSubnode = Nothing

                line = 2568
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentSubject" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    ' An empty subject keeps the default instead of clearing it, as does the body
                    ' below.
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ForwardAsAttachmentSubject = XMLDecode(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2569
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionForwardAsAttachmentBody" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ForwardAsAttachmentBody = XMLDecode(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2570
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionReplyWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    ' The reply settings are optional, each matched by name in this fixed order.
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ReplyWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2574
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionReplyCustomSubject" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    ' An empty custom subject keeps the action's default value.
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ReplyCustomSubject = XMLDecode(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2576
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionReplyBody" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.ReplyBody = XMLDecode(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                line = 2600
                subSubnode = actionNodeArr.Item(subindex)
                If subSubnode.Name = "ActionMarkAsReadWanted" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    If subSubnode.InnerText <> "" Then newTimedRule.Action.MarkAsUnreadWanted = CBool(subSubnode.InnerText)
                End If
                subSubnode = Nothing

                ' From here the action elements are required again and are read by position only,
                ' so they must all be present in this order.
                line = 2650
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' This is the first action element read by position again. If the optional
                ' elements above did not consume exactly the nodes present, this read lands on the
                ' wrong node.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.MarkAsUnreadValue = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2700
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.SetImportanceWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2710
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' SetImportance must be integer text; CInt raises on anything else and ends the
                ' load.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.SetImportance = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2720
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.FlagStatusWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2740
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' FlagStatus needs integer text, as in the condition section.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.FlagStatus = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2760
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Action.FlagDueDateWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2780
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' FlagDueDateAge needs integer text as well.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.FlagDueDateAge = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 2790
                subSubnode = actionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Enum.Parse accepts the DateInterval name, case-sensitive, or its number as text.
                ' The result goes to FlagDueDateAgeUnits through an implicit conversion.
                If subSubnode.InnerText <> "" Then newTimedRule.Action.FlagDueDateAgeUnits = [Enum].Parse(GetType(DateInterval), subSubnode.InnerText)
                subSubnode = Nothing


                line = 3000
                ' The exception element is the twelfth and last child that is read. Anything after
                ' it in the rule element is ignored.
                node = timedRuleNode.ChildNodes(index)
                index += 1
                WriteToDebugLog("ReadFromXML", node.Name & ": ")
                Dim exceptionNodeArr As XmlNodeList = node.ChildNodes
                ' subindex is reset so the exception list is read from its own first child.
                subindex = 0
                node = Nothing

                ' The exception section has no other name checks, so every exception element after
                ' this one must be present in exactly this order.
                line = 3030
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.AgeWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3040
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Exception.Age, like Condition.Age, has no empty check, and the text is assigned
                ' as it stands.
                newTimedRule.Exception.Age = subSubnode.InnerText
                subSubnode = Nothing

                line = 3050
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' The unit parse matches the condition's: a DateInterval name or number, stored
                ' through CInt.
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.AgeUnits = CInt([Enum].Parse(GetType(DateInterval), subSubnode.InnerText))
                subSubnode = Nothing

                line = 3100
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.SubjectWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3150
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' Subject and Body are assigned even when empty, as on the condition side.
                newTimedRule.Exception.Subject = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3200
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.BodyWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3250
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                newTimedRule.Exception.Body = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3300
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.EmailFromWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3320
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                ' The exception's sender list is a new collection, separate from the condition's.
                newRecipientList = New CRDORecipients
                recipientNodeArr = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k

                ' Assigned even when empty, which replaces the exception's initial EmailFrom.
                newTimedRule.Exception.EmailFrom = newRecipientList

                line = 3340
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.EmailToOrCCWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 800
                ' This uses the same optional pattern as the condition section. Without
                ' ExceptionEmailToOrCCType, the next read takes the recipient list from this same
                ' node.
                subSubnode = exceptionNodeArr.Item(subindex)
                If subSubnode.Name = "ExceptionEmailToOrCCType" Then
                    subindex += 1
                    WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                    ' Here the type text goes through CInt, so a non-numeric value raises and
                    ' fails the load.
                    If subSubnode.InnerText <> "" Then newTimedRule.Exception.EmailToOrCCType = CInt(subSubnode.InnerText)
                    subSubnode = Nothing
                End If

                line = 3360
                ' With the optional type present this reads the next node; otherwise it re-reads
                ' the one fetched above. This keeps later exception reads aligned.
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                newRecipientList = New CRDORecipients
                recipientNodeArr = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k
                newTimedRule.Exception.EmailToOrCC = newRecipientList

                ' This step label repeats the one used for EmailToOrCCWanted. An error reported at
                ' 3340 can come from either of the two steps.
                line = 3340
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.EmailSentOnBehalfOfWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                ' The step label 3360 is shared with the To/CC list above in the same way.
                line = 3360
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                newRecipientList = New CRDORecipients
                recipientNodeArr = subSubnode.ChildNodes
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & recipientNodeArr.Count & " recipients")
                For k As Integer = 0 To recipientNodeArr.Count - 1
                    Dim newRecipient As New CRDORecipient
                    Dim recipientNode As XmlNode = recipientNodeArr.Item(k)
                    newRecipient.EmailAddress = XMLDecode(recipientNode.Attributes.Item(0).InnerText)
                    newRecipient.RecipAddressType = XMLDecode(recipientNode.Attributes.Item(1).InnerText)
                    newRecipient.AddressEntryId = recipientNode.Attributes.Item(2).InnerText
                    newRecipient.DisplayName = XMLDecode(recipientNode.InnerText)
                    WriteToDebugLog("ReadFromXML", "Recipient " & k + 1 & ": " & newRecipient.DisplayName)
                    newRecipientList.Add(newRecipient)
                    recipientNode = Nothing
                    newRecipient = Nothing
                Next k
                newTimedRule.Exception.EmailSentOnBehalfOf = newRecipientList

                line = 3400
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.AttachmentNameWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3420
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' An empty attachment name clears the value, matching the condition section.
                newTimedRule.Exception.AttachmentName = XMLDecode(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3500
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.HasAttachmentsWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3600
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.UnreadWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3650
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.Unread = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3700
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.RepliedToWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3750
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.RepliedTo = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 3760
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.LastModificationTimeWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing


                ' These steps reuse the condition section's labels 1040 to 1180. An error message
                ' showing one of those labels can come from either section.
                line = 1040
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagStatusWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1060
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' The exception flag fields need integer text, as in the condition.
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagStatus = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1080
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateOverWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1100
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateOverAge = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1120
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateOverAgeUnits = [Enum].Parse(GetType(DateInterval), subSubnode.InnerText)
                subSubnode = Nothing

                line = 1140
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateUnderWanted = CBool(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1160
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateUnderAge = CInt(subSubnode.InnerText)
                subSubnode = Nothing

                line = 1180
                subSubnode = exceptionNodeArr.Item(subindex)
                subindex += 1
                WriteToDebugLog("ReadFromXML", subSubnode.Name & ": " & subSubnode.InnerText)
                ' This is the last exception field. A file whose exception element ends before it
                ' fails here, and the rule is not added.
                If subSubnode.InnerText <> "" Then newTimedRule.Exception.FlagDueDateUnderAgeUnits = [Enum].Parse(GetType(DateInterval), subSubnode.InnerText)
                subSubnode = Nothing


                line = 4000
                ' A rule is added only after all of its sections are read. A failure partway
                ' through a rule drops that rule, but rules added earlier in the same load stay in
                ' the list.
                m_timedRules.Add(newTimedRule)
                ' The list keeps the rule; only the local reference is dropped.
                newTimedRule = Nothing
            End If

            ' The node is released before the next pass reads the following child of TimedRules.
            timedRuleNode = Nothing
        Next i

        line = 5000
        ' Sorting runs once, after every rule node is read, and it covers the whole list,
        ' including rules from earlier loads or from Add.
        Dim ruleSorter As CTimedRules.CSortComparer = New CTimedRules.CSortComparer
        ' ArrayList.Sort is not stable. Rules with the same ExecutionOrder may end up in any order
        ' relative to each other, and they then run in that order.
        m_timedRules.Sort(ruleSorter)
        ' Lists with zero or one rule are sorted trivially, and a load of only FileVersion still
        ' reaches here and returns True.
        ruleSorter = Nothing

        timedRuleNodes = Nothing
        timedRulesTagNode = Nothing
        timedRulesTagList = Nothing
        xmlDocument = Nothing

        ' True is returned only when every child of TimedRules was read and the sort finished.
        Return True
hell:
        ' The message names the last step label reached, which points to the field being read when
        ' the error happened.
        YSUtil_MsgBox("Error occurred at line " & line & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ReadFromXML")
        Return success
    End Function


    ''' <summary>
    ''' Writes all rules to the per-profile file, or to saveToPath when it is given. Before writing,
    ''' every TimedRuleId is renumbered to the rule's 1-based position, so ids 3, 7 and 9 become 1,
    ''' 2 and 3. Ids that callers hold for Find or Remove no longer match after a save.
    ''' </summary>
    Public Function Save(Optional ByVal saveToPath As String = "") As Boolean
        ' An error while renumbering or building the XML goes to the handler before any file is
        ' touched.
        On Error GoTo hell

        Dim line As Integer = 2

        Dim i As Integer
        ' Renumbering changes the in-memory rules as well as the file. Even if the write later
        ' fails, the ids already match list positions.
        For i = 1 To m_timedRules.Count
            Dim timedRule As CTimedRule = m_timedRules(i - 1)
            timedRule.TimedRuleId = i
            timedRule = Nothing
        Next i

        line = 4

        ' The file text is built by string concatenation. Each rule's ToXML output is inserted as
        ' it stands, so ToXML must write the children in the exact order ReadFromXML reads them.
        Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine
        ' ReadFromXML takes the first TimedRules element, and this is the only one written.
        xml &= "<TimedRules>" & vbNewLine
        ' ReadFromXML treats this element as the only non-rule child and does not read a rule from
        ' it.
        xml &= vbTab & "<FileVersion>5.1</FileVersion>" & vbNewLine
        line = 6
        For i = 1 To m_timedRules.Count
            Dim timedRule As CTimedRule = m_timedRules(i - 1)
            ' ToXML runs after renumbering, so the id written for each rule equals its 1-based
            ' position.
            xml &= timedRule.ToXML()
            timedRule = Nothing
        Next i
        ' The list in memory is never sorted by Save; rules are written in their current order.
        ' That order becomes the file order for the next load, and the load then sorts by
        ' ExecutionOrder.
        xml &= "</TimedRules>"

        line = 8
        Dim path As String
        ' This path must stay identical to the one built in Load, or saved rules will not be found
        ' on the next load. With no stored profile the file is "TimedEmailOrganizerRules -
        ' Default.xml", appended directly to the string returned for the app data folder.
        If saveToPath = "" Then
            Dim profileName As String = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "RDOChosenProfile", "Default")
            path = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & profileName & ".xml"
        Else
            path = saveToPath
        End If

        ' Save returns False when the write failed, after the warning shown inside WriteToXMLFile.
        Return WriteToXMLFile(xml, path)

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Save")
        ' Return Nothing from a Boolean function yields False.
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the file with xmlContent, creating the folder first when it is missing. Returns
    ''' False after showing a warning when the folder or the file cannot be written.
    ''' </summary>
    Private Function WriteToXMLFile(ByVal xmlContent As String, Optional ByVal saveToPath As String = "") As Boolean
        On Error GoTo hell

        Dim success As Boolean = False
        ' filePath is kept for the warning text, so the message names the path that failed.
        Dim filePath As String = saveToPath

        ' With an empty path no folder is created and the open below raises, which ends in the
        ' warning path.
        If filePath <> "" Then
            ' In Visual Basic names are case-insensitive, so a local named path in this method
            ' would hide System.IO.Path here. A bare file name gives an empty folder name, and
            ' CreateDirectory then raises into the warning.
            Dim folderName As String = Path.GetDirectoryName(saveToPath)
            If Not Directory.Exists(folderName) Then
                ' CreateDirectory also creates any missing parent folders along the path.
                Directory.CreateDirectory(folderName)
            End If
        End If

        ' The full rules XML, including recipient addresses, goes to the debug log on every save.
        WriteToDebugLog("WriteToXMLFile", "Saving to file " & filePath & ": " & vbNewLine & xmlContent)

        Dim append As Boolean = False
        Dim objWrite As StreamWriter
        ' With append set to False the whole file is replaced. The writer's default encoding is
        ' UTF-8, which matches the declaration Save writes at the top.
        objWrite = My.Computer.FileSystem.OpenTextFileWriter(filePath, append)
        ' The whole content is written in one call. A failure partway can leave the file
        ' truncated, since append is False and the file was already emptied on open.
        objWrite.Write(xmlContent)
        objWrite.Flush()
        ' Close also flushes and releases the file, and Dispose after Close has no further effect.
        objWrite.Close()
        objWrite.Dispose()
        objWrite = Nothing

        Return True

hell:
        YSUtil_MsgBox("Warning: Could not write to file '" & filePath & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.WriteToXMLFile")
        ' Err.Clear resets the error object, so callers checking Err afterwards see no error.
        Err.Clear()
        ' objWrite is still Nothing when the failure came before the writer opened, such as an
        ' error creating the folder.
        If Not objWrite Is Nothing Then objWrite.Dispose()
        Return success
    End Function

    ''' <summary>
    ''' Runs every enabled rule against the session in list order, which after loading is
    ''' ExecutionOrder. If any rule's Execute returned True, the rules are saved once at the end. An
    ''' error in any rule stops the loop and skips the save, even for rules that already ran.
    ''' </summary>
    Public Function ExecuteAllRules(ByVal myRDOSession As Redemption.RDOSession, Optional ByVal calledFromTimer As Boolean = False) As Boolean
        On Error GoTo hell

        ' The function returns True whenever the loop and the optional save finish without an
        ' error, whether or not any rule ran.
        Dim success As Boolean = False
        Dim i As Integer

        ' saveRequired gathers the results across all rules, so at most one Save happens per call.
        Dim saveRequired As Boolean = False

        ' The upper bound is evaluated once when the loop starts. If the list shrank during the
        ' run, for example through a WorkingOnRule handler, m_timedRules(i - 1) would raise and
        ' end in the handler.
        For i = 1 To m_timedRules.Count
            ' Raised for every rule, enabled or not, with its 1-based position, so listeners can
            ' show progress as i of Count.
            RaiseEvent WorkingOnRule(i)
            Dim timedRule As CTimedRule = m_timedRules(i - 1)
            If timedRule.Enabled Then
                ' Only Execute's Boolean result is used here. A single True from any rule is
                ' enough to mark the whole set for saving.
                If timedRule.Execute(myRDOSession) Then saveRequired = True
            End If
            timedRule = Nothing
        Next i

        If saveRequired Then
            If calledFromTimer Then
                ' TimerCanSaveRules is a string setting converted to Boolean here, and a missing
                ' setting counts as True. A timer run saves only if something has set the setting
                ' back to True since the last run that needed a save.
                If GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "True") Then
                    ' Save with no path writes to the per-profile file and renumbers every rule's
                    ' id. Its result is not checked, so a failed write is known only from the
                    ' warning inside WriteToXMLFile.
                    Save()
                Else
                    ' When the timer skips saving, changes made by this run stay only in memory.
                    WriteToLog("ExecuteAllRules", "Warning: Timer is skipping saving rules because they were overwritten by user while the timer was running")
                End If
            Else
                ' A call not made from the timer always saves when a rule reported True, whatever
                ' the setting holds.
                Save()
            End If
            ' The setting is cleared after every run that needed saving, whether or not that run
            ' saved. Changes from the next timer run stay unsaved unless the setting is set True
            ' again in between.
            SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "False")
        End If

        ' The return value does not say whether a save happened, only that no error reached the
        ' handler.
        Return True

hell:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ExecuteAllRules")
        Return success
    End Function
#End Region

    ''' <summary>
    ''' Orders rules ascending by ExecutionOrder, so 3, 1, 2 becomes 1, 2, 3. Both arguments must be
    ''' CTimedRule. Anything else raises, shows a message, and compares as equal.
    ''' </summary>
    Friend Class CSortComparer : Implements System.Collections.IComparer
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            On Error GoTo hell
            ' With late conversion, an argument that is not a CTimedRule raises an
            ' InvalidCastException here, which goes to the handler.
            Dim rule1 As CTimedRule = x
            Dim rule2 As CTimedRule = y

            ' For example, orders 5 and 2 give 1, so the rule with 5 sorts after the one with 2.
            ' Equal orders give 0, which leaves their relative order to the sort.
            If rule1.ExecutionOrder < rule2.ExecutionOrder Then
                Return -1
            ElseIf rule1.ExecutionOrder = rule2.ExecutionOrder Then
                Return 0
            Else
                Return 1
            End If

hell:
            YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.CSortComparer.Compare")
            ' Return Nothing yields 0 for an Integer, so a failed comparison counts the two items
            ' as equal.
            Return Nothing
        End Function

    End Class

End Class
