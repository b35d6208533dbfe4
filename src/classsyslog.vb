' Records events in a syslog table of a local SQL Server Compact database file, and reads,
' filters, counts, exports and clears them. The public add overloads write through perform_add on
' this class's own connection, which numbers each row max(i)+1 and drops the lowest i once the
' table holds MAXEVENTS rows. The busy flag makes an add that arrives during a write queue its
' item, and the outer add then drains that queue in arrival order. wheretext builds the filter
' text shared by count, clearfiltered and both exporters. Those methods walk matching rows one at
' a time through min(i)/max(i) bounds on the shared SQL connection. The public fields act as one
' current record, filled by add(type,text) and by load.
Imports System.Data.SqlServerCe
Imports System.Xml

Public Class classsyslog

    ''' <summary>
    ''' Stored as a byte in the type column; members after FILESAVED are caller aliases for the same
    ''' values. In wheretext, bit i of the filter's type mask selects stored type i+1, so bit 0 is
    ''' LOGENTRY_CALIB and bit 6 is LOGENTRY_FILESAVED.
    ''' </summary>
    Enum types As Byte
        LOGENTRY_BLANK = 0
        LOGENTRY_CALIB
        LOGENTRY_CONFIG
        LOGENTRY_ERROR
        LOGENTRY_POWER
        LOGENTRY_INFO
        LOGENTRY_SECURITY
        LOGENTRY_FILESAVED
        ' The names the callers use for the same stored types.
        Calibration = LOGENTRY_CALIB
        Method = LOGENTRY_CONFIG
        analysiserror = LOGENTRY_ERROR
        ''' <summary>
        ''' Both aliases share LOGENTRY_ERROR, so entries logged under either name also update
        ''' globals.lastloggederror in perform_add.
        ''' </summary>
        diagnostics = LOGENTRY_ERROR
        information = LOGENTRY_INFO
        audittrail = LOGENTRY_INFO
        incidents = LOGENTRY_SECURITY
        usaction = LOGENTRY_SECURITY
    End Enum

    ''' <summary>
    ''' perform_add checks the row count against this value before every insert; at exactly 11000
    ''' rows it deletes the lowest i first, so the count stays at 11000 while i keeps rising.
    ''' </summary>
    Public Const MAXEVENTS As Long = 11000
    Public Const LIMITEVENTS As Long = 10000 ' cannot add additional events once this level has been reached
    ''' <summary>
    ''' capacitywarnings shows the approaching-full prompt for 9000 to 9999 rows and the full
    ''' message from 10000 rows upward.
    ''' </summary>
    Public Const WARNEVENTS As Long = 9000 ' approaching full events warning message displayed

    ''' <summary>
    ''' These public fields hold the current record: add(type,text) and the drain loop in
    ''' add(DateTime) fill them before writing, and load fills them from a stored row for the caller
    ''' to read.
    ''' </summary>
    Public type As types
    ''' <summary>
    ''' Derived text copies of datetime, always in dd/MM/yy and HH:mm:ss, set by
    ''' perform_add(DateTime) and load rather than taken from the configured date format.
    ''' </summary>
    Public datestr, timestr As String
    Public datetime As DateTime
    Public username As String
    Public text As String
    ''' <summary>
    ''' Stored as 0 on insert and set to 1 by either exporter when autoclear is off.
    ''' </summary>
    Public exported As Byte
    Public comment As String

    ''' <summary>
    ''' True while a write and its queue drain are running, so any add reached in that time queues
    ''' its item instead of starting a second write.
    ''' </summary>
    Private busy As Boolean
    ''' <summary>
    ''' Items queued while busy, written oldest first and removed only after perform_add returns.
    ''' </summary>
    Private queue As New List(Of classsyslogitem)
    ''' <summary>
    ''' This connection and command are used only by perform_add through sqlcommon; every other
    ''' method goes through the shared SQL module connection, so logging does not disturb a
    ''' connection left open by count, load or clearindividual.
    ''' </summary>
    Private SQL_Connection As New SqlCeConnection
    Private SQL_Command As New SqlCeCommand

    ''' <summary>
    ''' Snapshot of one event, used to hold queued entries and as the row buffer when exporting to
    ''' XML.
    ''' </summary>
    Public Class classsyslogitem
        Public type As classsyslog.types
        Public datetime As DateTime
        Public username As String
        Public text As String
        Public comment As String
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Resolves the user from the login state. With a valid loggedin index, member(0) is used
        ''' when member(2)'s pin equals disablingpin(). Otherwise the logged-in member's name is
        ''' used, with "administrator" reported as "supervisor" when cfrenabled is 0. With loggedin
        ''' out of range it falls back to member(0), or to "unknown" when there are no members.
        ''' </summary>
        Public Sub New(ByVal _type As classsyslog.types, ByVal _text As String)
            type = _type
            text = _text
            datetime = Now
            If globals.users.loggedin < globals.users.member.Count Then
                If globals.users.member(2).pin = globals.users.disablingpin() Then
                    username = globals.users.member(0).name
                Else
                    username = globals.users.member(globals.users.loggedin).name
                    If globals.instrument.cfrenabled = 0 AndAlso username = "administrator" Then
                        username = "supervisor"
                    End If
                End If
            Else
                If globals.users.member.Count > 0 Then
                    username = globals.users.member(0).name
                Else
                    username = "unknown"
                End If
            End If
        End Sub
        ''' <summary>
        ''' Takes the user name as given, with no login lookup, and stamps the current time.
        ''' </summary>
        Public Sub New(ByVal _type As classsyslog.types, ByVal _username As String, ByVal _text As String)
            type = _type
            text = _text
            username = _username
            datetime = Now
        End Sub
        ''' <summary>
        ''' Builds one event element with date, time, type, user, text, comment and exported
        ''' children. exporttoxml passes createdeclaration False, so only the element markup is
        ''' returned, ready to place inside its results element. Date and time each carry their
        ''' format string beside the value, so a reader can parse them.
        ''' </summary>
        Public Function outputxml(ByVal createdeclaration As Boolean, ByVal eventexported As Byte) As String
            Dim xmldoc As XmlDocument
            Dim xmlnode As XmlNode
            Dim newnode As XmlNode
            Dim commenttext As String

            xmldoc = New XmlDocument

            commenttext = Me.comment
            ' An empty comment is written as "-", so the comment element always has text.
            If commenttext = "" Then
                commenttext = "-"
            End If

            ' <?xml version="1.0" encoding="us-ascii"?>
            If createdeclaration Then
                Dim xmldeclaration As XmlNode
                xmldeclaration = xmldoc.CreateXmlDeclaration("1.0", "US-ASCII", "yes")
                xmldoc.AppendChild(xmldeclaration)
            End If

            xmlnode = xmldoc.CreateElement("event")
            xmldoc.AppendChild(xmlnode)

            newnode = ADP600.modxml.createXMLNewNode(xmldoc, xmlnode, "date")

            ' The date follows the currently configured format, and the same format string is
            ' written in lower case as the format child.
            modxml.createXMLInnerTextNode(xmldoc, newnode, "value", Me.datetime.ToString(globals.config.datetime.currentdateformat()))
            modxml.createXMLInnerTextNode(xmldoc, newnode, "format", globals.config.datetime.currentdateformat().ToLower)

            newnode = ADP600.modxml.createXMLNewNode(xmldoc, xmlnode, "time")

            modxml.createXMLInnerTextNode(xmldoc, newnode, "value", Me.datetime.ToString("HH:mm:ss"))
            modxml.createXMLInnerTextNode(xmldoc, newnode, "format", "HH:mm:ss")

            ' The type is written as its long name from typetext, e.g. 3 becomes "Error Message",
            ' rather than as the stored number.
            modxml.createXMLInnerTextNode(xmldoc, xmlnode, "type", modxml.formatstringforXML(globals.syslog.typetext(Me.type, False)))
            modxml.createXMLInnerTextNode(xmldoc, xmlnode, "user", modxml.formatstringforXML(Me.username))
            modxml.createXMLInnerTextNode(xmldoc, xmlnode, "text", modxml.formatstringforXML(Me.text))
            modxml.createXMLInnerTextNode(xmldoc, xmlnode, "comment", modxml.formatstringforXML(commenttext))
            modxml.createXMLInnerTextNode(xmldoc, xmlnode, "exported", eventexported.ToString)

            ' InnerXml gives the document's markup as one string without indentation.
            Return (xmldoc.InnerXml)
        End Function
    End Class

    ''' <summary>
    ''' Builds the item first, so a queued entry keeps the time of the call rather than the time it
    ''' is written. Always returns True.
    ''' </summary>
    Public Function add(ByVal _type As types, ByVal _user As String, ByVal _text As String) As Boolean
        Dim syslogitem As classsyslogitem

        syslogitem = New classsyslogitem(_type, _user, _text)

        If busy = True Then
            ' add to queue
            queue.Add(syslogitem)
        Else
            ' busy stays set across the write and the queue drain, so adds made meanwhile are
            ' appended to queue and written by this call.
            Me.busy = True
            Me.add(syslogitem)
            Me.busy = False
        End If
        Return (True)
    End Function

    ''' <summary>
    ''' When not busy, this writes from the instance fields rather than from the item it built. The
    ''' user is the logged-in member's name, or "unknown" if that lookup throws, so the
    ''' administrator-to-supervisor mapping of the item constructor applies only to entries that get
    ''' queued.
    ''' </summary>
    Public Function add(ByVal _type As types, ByVal _text As String) As Boolean
        Dim syslogitem As classsyslogitem

        syslogitem = New classsyslogitem(_type, _text)

        If busy = True Then
            ' add to queue
            queue.Add(syslogitem)
        Else
            Me.busy = True

            Me.type = _type
            Me.text = _text
            Me.datetime = Now

            Try
                Me.username = globals.users.member(globals.users.loggedin).name
            Catch ex As Exception
                Me.username = "unknown"
            End Try

            add(Me.datetime)
            Me.busy = False

        End If
        Return (True)
    End Function

    ''' <summary>
    ''' Writes the current record, then copies each queued item into the instance fields and writes
    ''' it the same way. Afterwards the fields hold the last drained item.
    ''' </summary>
    Private Function add(ByVal currentdate As DateTime) As Boolean

        perform_add(currentdate)

        While queue.Count > 0
            Me.text = queue(0).text
            Me.type = queue(0).type
            Me.username = queue(0).username
            currentdate = queue(0).datetime
            Me.datetime = currentdate
            perform_add(currentdate)
            ' The head item is removed only after its write, so the next loop pass reads the
            ' following item.
            queue.RemoveAt(0)
        End While

    End Function

    ''' <summary>
    ''' Same drain order as the DateTime overload, but items are written directly and the instance
    ''' fields are left untouched.
    ''' </summary>
    Private Function add(ByVal syslogitem As classsyslogitem) As Boolean

        perform_add(syslogitem)

        While queue.Count > 0
            perform_add(queue(0))
            queue.RemoveAt(0)
        End While

    End Function

    ''' <summary>
    ''' Picks the new index from the row count. Zero rows give i=0. A full table of i=0..10999
    ''' (11000 rows) deletes i=0, then max(i)=10999 gives i=11000. Any other count gives max(i)+1,
    ''' so indices are never reused while rows remain.
    ''' </summary>
    Private Function perform_add(ByVal syslogitem As classsyslogitem) As Boolean
        Dim addindex As Long
        Dim maxindexstr As String = ""

        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

        addindex = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i", "")

        If addindex = MAXEVENTS Then
            ' full table so delete lowest index
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "min(i)", "syslog", "i >= 0", maxindexstr)
            addindex = Convert.ToInt32(maxindexstr)
            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i=" + addindex.ToString)
            ' 1 is only a marker that forces the max(i) lookup below, since rows still remain
            ' after the single delete.
            addindex = 1
        End If

        If addindex > 0 Then
            ' get maximum index if any database entries present - if not then addindex=0 will start index at zero
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "max(i)", "syslog", "i >= 0", maxindexstr)
            addindex = Convert.ToInt32(maxindexstr) + 1
        End If

        ' Values are inlined into the statement text. The date uses DateTime's default ToString,
        ' user and text pass through SQL.FormatString, and every new row starts with exported 0
        ' and an empty comment.
        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i,type,datetime,username,text,exported,comment", addindex.ToString + "," + Convert.ToByte(syslogitem.type).ToString + ",'" + syslogitem.datetime.ToString + "','" + SQL.FormatString(syslogitem.username) + "','" + SQL.FormatString(syslogitem.text) + "',0,''")

        ' The connection is closed after each row, so the database file is not held open between
        ' log entries.
        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\ADP600\Databases\syslog.sdf", "")

        ' last logged error indicated in status bar
        If syslogitem.type = types.LOGENTRY_ERROR Then
            ' Unlike the DateTime overload, this path does not set lastloggederror.datestr or
            ' timestr.
            globals.lastloggederror.type = syslogitem.type
            globals.lastloggederror.datetime = syslogitem.datetime
            globals.lastloggederror.username = syslogitem.username
            globals.lastloggederror.text = syslogitem.text
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Same numbering and insert as the item overload, but the row comes from the instance fields,
    ''' and datestr and timestr are set first so the last-error copy below can include them.
    ''' </summary>
    Private Function perform_add(ByVal currentdate As DateTime) As Boolean
        Dim addindex As Long
        Dim maxindexstr As String = ""

        datestr = currentdate.ToString("dd/MM/yy")
        timestr = currentdate.ToString("HH:mm:ss")

        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

        addindex = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i", "")

        If addindex = MAXEVENTS Then
            ' full table so delete lowest index
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "min(i)", "syslog", "i >= 0", maxindexstr)
            addindex = Convert.ToInt32(maxindexstr)
            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i=" + addindex.ToString)
            addindex = 1
        End If

        If addindex > 0 Then
            ' get maximum index if any database entries present - if not then addindex=0 will start index at zero
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "max(i)", "syslog", "i >= 0", maxindexstr)
            addindex = Convert.ToInt32(maxindexstr) + 1
        End If

        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>", "syslog", "i,type,datetime,username,text,exported,comment", addindex.ToString + "," + Convert.ToByte(Me.type).ToString + ",'" + Me.datetime.ToString + "','" + SQL.FormatString(Me.username) + "','" + SQL.FormatString(Me.text) + "',0,''")

        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\ADP600\Databases\syslog.sdf", "")

        ' last logged error indicated in status bar
        If Me.type = types.LOGENTRY_ERROR Then
            globals.lastloggederror.type = Me.type
            globals.lastloggederror.datestr = Me.datestr
            globals.lastloggederror.timestr = Me.timestr
            globals.lastloggederror.datetime = Me.datetime
            globals.lastloggederror.username = Me.username
            globals.lastloggederror.text = Me.text
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Deletes every row, so the next perform_add sees a count of zero and restarts numbering at
    ''' i=0.
    ''' </summary>
    Public Function clear() As Boolean

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

        SQL.Delete_All("syslog")

        SQL.DB_Open(False, "", "")

        Return (True)

    End Function

    ''' <summary>
    ''' i is a stored index value, not a position. keepopen defaults to True, leaving the shared
    ''' connection open so loops such as clearfiltered can delete many rows without reopening; close
    ''' or a later DB_Open(False) shuts it.
    ''' </summary>
    Public Function clearindividual(ByVal i As Integer, Optional ByVal keepopen As Boolean = True) As Boolean
        ' delete individual record
        Dim retval As Boolean

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

        retval = SQL.Delete("syslog", "i=" + i.ToString)

        If Not keepopen Then SQL.DB_Open(False, "", "")

        Return (retval)

    End Function

    ''' <summary>
    ''' Deletes every row matching the filter, one at a time, in the filter's sort order. The cursor
    ''' ei starts below all indices for oldest-first or above them for newest-first. Each pass finds
    ''' the nearest matching i, deletes it and steps one past it. For matches 5, 9 and 12
    ''' oldest-first: ei=-1 finds 5, then ei=6 finds 9, then ei=10 finds 12. Returns whether the
    ''' database opened.
    ''' </summary>
    Public Function clearfiltered(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
        ' determine number of events to clear
        ' delete individual records
        Dim ei, itemindex, itemcount As Long
        Dim dbopen As Boolean = False
        Dim indexstr As String = ""
        Dim wheretext As String = ""

        itemindex = 0

        ' The count is fixed before deleting starts and bounds the loop, so exactly that many rows
        ' are looked up.
        itemcount = globals.syslog.count(filteroptions, False)

        If itemcount > 0 Then

            dbopen = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

            If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                ei = -1
            Else
                ei = Long.MaxValue
            End If

            picprogress.Visible = True

            While (itemindex < itemcount And dbopen = True)
                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(418), (itemindex + 1).ToString + globals.lang.names(88) + itemcount.ToString)
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    wheretext = globals.syslog.wheretext(filteroptions) + " and i >= " + ei.ToString
                    SQL.Get_Text_Generic("min(i)", "syslog", wheretext, indexstr)
                Else
                    wheretext = "(" + globals.syslog.wheretext(filteroptions) + ") and i <= " + ei.ToString
                    SQL.Get_Text_Generic("max(i)", "syslog", wheretext, indexstr)
                End If
                ' The bound found becomes the cursor and the row to delete; Convert.ToInt64 throws
                ' if the lookup returned text that is not a number.
                ei = Convert.ToInt64(indexstr)
                clearindividual(ei, True)
                itemindex = itemindex + 1
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    ei = ei + 1
                Else
                    ei = ei - 1
                End If
            End While

            ' Closes the connection that clearindividual left open with keepopen True.
            SQL.DB_Open(False, "", "")

            If dbopen Then
                ' Logged after closing the shared connection; add writes through this class's own
                ' connection.
                globals.syslog.add(types.LOGENTRY_INFO, "Exported items cleared from system log.")
            End If

            picprogress.Visible = False
        End If

        Return (dbopen)

    End Function

    ''' <summary>
    ''' Reuses the shared connection when it is already open on the syslog file, otherwise closes
    ''' whatever is open and opens syslog. With leaveopen True it stays open, so a following count
    ''' or load skips the reopen. A Nothing filter is replaced by a new default filter object.
    ''' </summary>
    Public Function count(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing, Optional ByVal leaveopen As Boolean = False) As Long

        If Not (SQL.SQL_Database_Filename = "\SDMemory\ADP600\Databases\syslog.sdf" And SQL.SQL_Connection.State = ConnectionState.Open) Then
            ' allowing efficient operation of e.g. clear filtered
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")
        End If

        Dim retval As Long

        If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions

        retval = SQL.Count("syslog", "i", wheretext(filteroptions))

        If Not leaveopen Then SQL.DB_Open(False, "", "")

        Return (retval)
    End Function

    ''' <summary>
    ''' Counts with a raw where text; capacitywarnings passes "" to count every row.
    ''' </summary>
    Public Function count(ByVal where As String, Optional ByVal leaveopen As Boolean = False) As Long

        If Not (SQL.SQL_Database_Filename = "\SDMemory\ADP600\Databases\syslog.sdf" And SQL.SQL_Connection.State = ConnectionState.Open) Then
            ' allowing efficient operation of e.g. clear filtered
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")
        End If

        Dim retval As Long

        retval = SQL.Count("syslog", "i", where)

        If Not leaveopen Then SQL.DB_Open(False, "", "")

        Return (retval)
    End Function

    ''' <summary>
    ''' Builds the filter condition without the WHERE keyword. Set type bits form an OR group, for
    ''' example mask 5 (bits 0 and 2) gives "(type=1 OR type=3)". Date, user, exported and comment
    ''' conditions follow, each appended with a leading " AND ", so the text starts with the type
    ''' group only when some type bit is set.
    ''' </summary>
    Public Function wheretext(Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As String
        ' Set where to filter by type and/or dates and/or user

        Dim type As String = ""
        Dim first As Boolean = True

        If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions

        Dim i As Integer
        For i = 0 To 7
            ' add items required by using their representative binary values
            If filteroptions.type And CLng(2 ^ i) Then
                If Not first Then
                    type = type + " OR "
                Else
                    first = False
                    type = "("
                End If
                type = type + "type=" + (i + 1).ToString
            End If
        Next

        If type <> "" Then
            type = type + ")"
        End If

        Dim sdp, edp As Boolean
        sdp = False
        edp = False

        If filteroptions.startdate <> Nothing Then
            ' A start date left at Nothing or before 1900 adds no lower date bound; the end date
            ' below follows the same rule.
            If filteroptions.startdate >= New Date(1900, 1, 1) Then
                sdp = True
            End If
        End If

        If filteroptions.enddate <> Nothing Then
            If filteroptions.enddate >= New Date(1900, 1, 1) Then
                edp = True
            End If
        End If

        If sdp And edp Then
            ' The start bound is strictly after midnight of the start day. The end bound is before
            ' midnight of the day after the end date, so every entry on the end day itself
            ' matches.
            type = type + " AND (datetime>'" + filteroptions.startdate.ToString("yyyy-MM-dd") + "' AND datetime<'" + filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") + "')"
        ElseIf sdp Then
            type = type + " AND (datetime>'" + filteroptions.startdate.ToString("yyyy-MM-dd") + "')"
        ElseIf edp Then
            type = type + " AND (datetime<'" + filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") + "')"
        End If

        ' The user must match the stored name exactly, after the same FormatString escaping used
        ' when rows are written.
        If filteroptions.user <> Nothing AndAlso filteroptions.user <> "" Then type = type + " AND (username='" + SQL.FormatString(filteroptions.user) + "')"

        If filteroptions.exported <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
            ' An option value n above zero, other than all, filters on exported=n-1, e.g. 2
            ' selects exported=1.
            If filteroptions.exported > 0 Then ' i.e. yes or no chosen
                type = type + " AND (exported=" + CStr(filteroptions.exported - 1) + ")"
            End If
        End If

        If filteroptions.comment <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
            If filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                ' New rows store an empty comment, so "no" matches every entry that addcomment has
                ' not set.
                type = type + " AND (comment<>'')"
            ElseIf filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                type = type + " AND (comment='')"
            End If
        End If

        Return (type)
    End Function

    ''' <summary>
    ''' Reads all values of i in ascending order, takes the one at the given position, then loads
    ''' that row's fields into the instance fields. leavedbopen keeps the shared connection open for
    ''' the next call.
    ''' </summary>
    Public Function load(ByVal index As Long, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim count As Long
        Dim maxindexstr As String = ""
        Dim itemstrarray() As String
        Dim retval As Boolean

        ' The syslog file is opened only when no database file name is set; otherwise the current
        ' SQL connection is used as it stands.
        If SQL.SQL_Database_Filename = "" Then
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")
        End If

        count = SQL.Count("syslog", "i", "")

        ' index is the position among the stored rows in the order of i, not a value of i: with
        ' rows i=40, 41 and 43, index 2 loads row i=43. Returns False when index is not below the
        ' row count.
        If index < count Then

            Dim ids(,) As String = Nothing
            SQL.Get_Table("syslog", ids, 0, 0, "i", "i")
            ' count is reused here to hold the i value of the chosen row.
            count = Convert.ToInt64(ids(0, index))

            SQL.Get_Text_Generic("type,datetime,username,text,exported,comment", "syslog", "i=" + count.ToString, maxindexstr)
            ' The selected columns come back as one tab-separated string, split in the order they
            ' were listed.
            itemstrarray = maxindexstr.Split(Chr(9))

            Me.type = Convert.ToInt32(itemstrarray(0))

            ' The stored date text is converted to DateTime implicitly.
            Me.datetime = itemstrarray(1)

            Me.datestr = Me.datetime.ToString("dd/MM/yy")
            Me.timestr = Me.datetime.ToString("HH:mm:ss")

            Me.username = itemstrarray(2)
            Me.text = itemstrarray(3)
            Me.exported = itemstrarray(4)
            Me.comment = itemstrarray(5)

            retval = True
        Else
            retval = False
        End If

        If Not leavedbopen Then SQL.DB_Open(False, "", "")

        Return (retval)

    End Function

    ''' <summary>
    ''' Closes the shared connection left open by calls made with leaveopen, leavedbopen or
    ''' keepopen.
    ''' </summary>
    Public Sub close()

        SQL.DB_Open(False, "", "")

    End Sub

    ''' <summary>
    ''' Maps a stored type value to a display name: 0 gives "", 1 to 7 follow the types enum, and 8
    ''' gives "Unknown". Any other value throws IndexOutOfRangeException.
    ''' </summary>
    Public Function typetext(ByVal typeindex As Integer, ByVal shorttext As Boolean) As String

        Dim typesshort() As String = {"", "Calib.", "Config.", "Error", "Power", "Info.", "Security", "File", "Unknown"}
        Dim typeslong() As String = {"", "Calibration", "Configuration", "Error Message", "Power Status", "Information", "Security", "File Saved", "Unknown"}

        If shorttext Then
            Return (typesshort(typeindex))
        Else
            Return (typeslong(typeindex))
        End If

    End Function

    ''' <summary>
    ''' Writes matching rows to a CSV file in the filter's sort order, using the same min(i)/max(i)
    ''' cursor walk as clearfiltered. After each row is written it is deleted if autoclear is set,
    ''' otherwise marked exported=1. Returns False and shows an error dialog if the file cannot be
    ''' created or written.
    ''' </summary>
    Public Function exporttocsv(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal outputfile As String, ByVal path As String, ByVal autoclear As Boolean, Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean
        Dim itemcount, itemindex, itemstep As Long
        Dim maxindexstr As String = ""
        Dim itemstrarray() As String
        Dim errorExport As Boolean = False
        Dim csvfilestream As System.IO.StreamWriter = Nothing
        Dim dirinfo As System.IO.DirectoryInfo
        Dim Event_ExportOK As Boolean = True
        Dim wheretext As String = ""

        If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions

        itemcount = globals.syslog.count(filteroptions, False)

        If itemcount > 0 Then
            picprogress.Visible = True

            ' show animation with recording activity
            globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(130), "")

            ' path is joined to outputfile directly, so path must end with its directory
            ' separator.
            dirinfo = New System.IO.DirectoryInfo(path)

            ' Create directory if it does not exist
            If dirinfo.Exists = False Then
                Try
                    dirinfo.Create()
                Catch ex As Exception
                    Event_ExportOK = False
                End Try
            End If

            If Not errorExport Then
                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")
                ' starting position depends on sort order
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    ' Cursor start values as in clearfiltered: below every index for oldest-first,
                    ' above every index for newest-first.
                    itemstep = -1
                Else
                    itemstep = Long.MaxValue
                End If

                Try
                    csvfilestream = New System.IO.StreamWriter(path + outputfile)
                Catch ex As Exception
                    errorExport = True
                End Try
            End If

            ' write heading line
            If Not errorExport Then
                Try
                    ' The Index column holds the running export position starting at 0, not the
                    ' stored i.
                    csvfilestream.WriteLine("Index,Date,Time,Type,User,Text,Comment,Exported")
                Catch ex As Exception
                    errorExport = True
                End Try
            End If

            ' export data
            While (itemindex < itemcount And Not errorExport)

                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(303) + globals.lang.names(196), (itemindex + 1).ToString + globals.lang.names(88) + itemcount.ToString)

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    wheretext = globals.syslog.wheretext(filteroptions) + " and i >= " + itemstep.ToString
                    SQL.Get_Text_Generic("min(i)", "syslog", wheretext, maxindexstr)
                Else
                    wheretext = "(" + globals.syslog.wheretext(filteroptions) + ") and i <= " + itemstep.ToString
                    SQL.Get_Text_Generic("max(i)", "syslog", wheretext, maxindexstr)
                End If

                itemstep = Convert.ToInt64(maxindexstr)

                ' Column order here (datetime, type, username, text, comment, exported) differs
                ' from load's, and the array positions below depend on it.
                SQL.Get_Text_Generic("datetime,type,username,text,comment,exported", "syslog", "i=" + itemstep.ToString, maxindexstr)
                itemstrarray = maxindexstr.Split(Chr(9))

                Dim itemdatetime As DateTime = DateTime.Parse(itemstrarray(0))
                ' The stored type number is replaced in place by its short name before the line is
                ' built.
                itemstrarray(1) = globals.syslog.typetext(Convert.ToInt16(itemstrarray(1)), True)

                Try
                    ' Type, user, text and comment are quoted; ° in text and comment becomes an
                    ' apostrophe, and the comment's date is reformatted by commentcurrentdate. The
                    ' exported column shows the stored value from before this export marks the
                    ' row.
                    csvfilestream.WriteLine(itemindex.ToString + "," + itemdatetime.ToString(globals.config.datetime.currentdateformat()) + "," + itemdatetime.ToString("HH:mm:ss") + ",""" + itemstrarray(1) + """," + """" + itemstrarray(2) + """," + """" + itemstrarray(3).Replace("°", "'") + """," + """" + commentcurrentdate(itemstrarray(4)).Replace("°", "'") + """," + itemstrarray(5))
                Catch ex As Exception
                    errorExport = True
                End Try

                ' With autoclear, each exported row is deleted right after it is written.
                ' Otherwise the row is kept and marked exported=1, which the exported filter can
                ' then select. A row that could not be written is left as it is.
                If errorExport Then
                ElseIf autoclear Then
                    clearindividual(itemstep, True)
                Else
                    SQL.Set_Text_Generic("exported", "syslog", "i=" + itemstep.ToString, CStr(1))
                End If

                itemindex = itemindex + 1
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    itemstep = itemstep + 1
                Else
                    itemstep = itemstep - 1
                End If

            End While

            ' Closes the shared connection left open by clearindividual and the lookups before the
            ' file is closed.
            SQL.DB_Open(False, "", "")

            Try
                csvfilestream.Close()
            Catch ex As Exception
                errorExport = True
            End Try

            ' One error dialog covers any failure while opening, writing or closing the file.
            If errorExport Then
                globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(282), "", 9, False, False, False, False, False, True, False, False)
                Event_ExportOK = False
            Else
                Event_ExportOK = True
            End If

            picprogress.Visible = False
        End If

        Return (Event_ExportOK)

    End Function

    ''' <summary>
    ''' Same walk, ordering, autoclear and marking as exporttocsv, but each row becomes one event
    ''' element from classsyslogitem.outputxml. The elements are wrapped in a results root that
    ''' follows a single declaration written at the start.
    ''' </summary>
    Public Function exporttoxml(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal outputfile As String, ByVal path As String, ByVal autoclear As Boolean, Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean
        Dim itemcount, itemindex, itemstep As Long
        Dim maxindexstr As String = ""
        Dim itemstrarray() As String
        Dim errorExport As Boolean = False
        Dim xmlfilestream As System.IO.StreamWriter = Nothing
        Dim dirinfo As System.IO.DirectoryInfo
        Dim Event_ExportOK As Boolean = True
        Dim wheretext As String = ""
        Dim syslogitem As classsyslogitem

        ' One item is reused for every row; all of its fields, including comment, are overwritten
        ' on each pass.
        syslogitem = New classsyslogitem

        If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions

        itemcount = globals.syslog.count(filteroptions, False)

        If itemcount > 0 Then
            picprogress.Visible = True

            ' show animation with recording activity
            globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(130), "")

            dirinfo = New System.IO.DirectoryInfo(path)

            ' Create directory if it does not exist
            If dirinfo.Exists = False Then
                Try
                    dirinfo.Create()
                Catch ex As Exception
                    Event_ExportOK = False
                End Try
            End If

            If Not errorExport Then
                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")
                ' starting position depends on sort order
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    itemstep = -1
                Else
                    itemstep = Long.MaxValue
                End If

                Try
                    xmlfilestream = New System.IO.StreamWriter(path + outputfile)
                Catch ex As Exception
                    errorExport = True
                End Try
            End If

            ' write heading line
            If Not errorExport Then
                Try
                    ' The declaration is written once here, which is why outputxml is called with
                    ' createdeclaration False.
                    xmlfilestream.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "US-ASCII" + Chr(34) + " standalone=" + Chr(34) + "yes" + Chr(34) + "?>" + Chr(13) + Chr(10) + "<results>")
                Catch ex As Exception
                    errorExport = True
                End Try
            End If

            ' export data
            While (itemindex < itemcount And Not errorExport)

                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(303) + globals.lang.names(196), (itemindex + 1).ToString + globals.lang.names(88) + itemcount.ToString)

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    wheretext = globals.syslog.wheretext(filteroptions) + " and i >= " + itemstep.ToString
                    SQL.Get_Text_Generic("min(i)", "syslog", wheretext, maxindexstr)
                Else
                    wheretext = "(" + globals.syslog.wheretext(filteroptions) + ") and i <= " + itemstep.ToString
                    SQL.Get_Text_Generic("max(i)", "syslog", wheretext, maxindexstr)
                End If

                itemstep = Convert.ToInt64(maxindexstr)

                SQL.Get_Text_Generic("datetime,type,username,text,comment,exported", "syslog", "i=" + itemstep.ToString, maxindexstr)
                itemstrarray = maxindexstr.Split(Chr(9))

                Dim itemdatetime As DateTime = DateTime.Parse(itemstrarray(0))
                Dim exported As Byte = 0
                syslogitem.datetime = itemdatetime
                syslogitem.type = Convert.ToInt16(itemstrarray(1))
                syslogitem.username = itemstrarray(2)
                syslogitem.text = itemstrarray(3)
                syslogitem.comment = itemstrarray(4)
                ' The stored exported value is read before the row is marked, so a previously
                ' exported row shows 1 and a new one shows 0.
                exported = Convert.ToByte(itemstrarray(5))

                Try
                    xmlfilestream.WriteLine(syslogitem.outputxml(False, exported))
                Catch ex As Exception
                    errorExport = True
                End Try

                If errorExport Then
                ElseIf autoclear Then
                    clearindividual(itemstep, True)
                Else
                    SQL.Set_Text_Generic("exported", "syslog", "i=" + itemstep.ToString, CStr(1))
                End If

                itemindex = itemindex + 1
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    itemstep = itemstep + 1
                Else
                    itemstep = itemstep - 1
                End If

            End While

            SQL.DB_Open(False, "", "")

            ' The root element is closed whenever the stream exists, including after a write error
            ' part way through.
            If xmlfilestream IsNot Nothing Then xmlfilestream.WriteLine("</results>")

            Try
                xmlfilestream.Close()
            Catch ex As Exception
                errorExport = True
            End Try

            If errorExport Then
                globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(282), "", 9, False, False, False, False, False, True, False, False)
                Event_ExportOK = False
            Else
                Event_ExportOK = True
            End If

            picprogress.Visible = False

        End If

        Return (Event_ExportOK)

    End Function

    ''' <summary>
    ''' index is the stored i value, unlike load's position. The comment is quoted and escaped with
    ''' SQL.FormatString, and the result is True when at least one row was updated.
    ''' </summary>
    Public Function addcomment(ByVal index As Long, ByVal comment As String, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim rowsaffected As Integer

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<db-password>")

        rowsaffected = SQL.Set_Text_Generic("comment", "syslog", "i=" + index.ToString, "'" + SQL.FormatString(comment) + "'")

        If Not leavedbopen Then SQL.DB_Open(False, "", "")

        Return (rowsaffected <> 0)

    End Function

    ''' <summary>
    ''' When a comment has a comma and at least 17 characters, the eight characters after the first
    ''' comma are taken as a date and replaced by datestrformat's rendering in the current format.
    ''' Everything before and after them is kept; shorter comments, or comments without a comma, are
    ''' returned unchanged.
    ''' </summary>
    Public Function commentcurrentdate(ByVal comment As String) As String
        ' check for comment to determine whether to update comment with current date format if required
        Dim upcomment As String = comment
        Dim commentloc As Integer
        Dim formateddate As String

        If comment <> "" Then
            If comment.Contains(",") And comment.Length >= 17 Then
                ' this assumes date added by a file save operation as being only conducted using standard
                ' date format
                commentloc = comment.IndexOf(",") + 1
                formateddate = globals.config.datetime.datestrformat(comment.Substring(commentloc, 8))
                upcomment = comment.Substring(0, commentloc) + formateddate + comment.Substring(commentloc + 8)
            End If
        End If

        Return (upcomment)
    End Function

    ''' <summary>
    ''' Counts all rows and returns it through noevents. From LIMITEVENTS up, it shows the full
    ''' message and returns True. From WARNEVENTS up, it shows a prompt and returns True unless the
    ''' dialog returns 1. Below WARNEVENTS it shows nothing and returns False. Each message shown
    ''' also logs an information entry, which adds one row.
    ''' </summary>
    Public Function capacitywarnings(Optional ByRef noevents As Long = Nothing) As Boolean
        ' provide a warning to the user that the filesystem is approaching full
        Dim fulldisplayed As Boolean = False

        noevents = globals.syslog.count("", False)

        If noevents >= LIMITEVENTS Then
            globals.msgpopup.showdialog(globals.lang.names(196), (globals.lang.dialogsnext(637, 4) + vbCrLf + vbCrLf +
                       globals.lang.dialogsnext(642, 2)), globals.lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
            ' log error on system log
            globals.syslog.add(types.LOGENTRY_INFO, "System Log full message displayed.")
            fulldisplayed = True
        ElseIf noevents >= WARNEVENTS Then
            If globals.msgpopup.showdialog(globals.lang.names(13), (globals.lang.dialogsnext(645, 3) + vbCrLf + vbCrLf +
               globals.lang.dialogsnext(642, 2)), globals.lang.keyrefs(16), 7, False, False, False, False, False, True, False, False) = 1 Then
                ' do nothing
            Else
                fulldisplayed = True
            End If
            globals.syslog.add(types.LOGENTRY_INFO, "System Log approaching full message displayed.")
        End If

        Return (fulldisplayed)
    End Function

End Class
