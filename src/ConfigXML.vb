' Keeps configuration settings in an XML file: each Section/Entry path maps to a chain of nested
' elements, and the first text child of the last element holds the value. The constructor reads an
' optional trace filter, and Initialize creates the document and loads it. Reads, writes and
' deletes each lock the instance and pass through OpenConfig. OpenConfig reloads from disk when
' Dirty is set, walks the path or builds it, and saves whenever it changed the tree. Saving writes
' a .TEMP file, copies it to the backup name and then moves it over the live file; a successful
' load or save clears the shared Dirty flag.
Imports System.Xml
Imports System.IO


Public Class ConfigXML : Inherits ConfigFile
    ''' <summary>
    ''' Created only in Initialize, so Initialize must have run before any read, write or delete
    ''' reaches OpenConfig.
    ''' </summary>
    Private Xml As XmlDocument = Nothing
    ''' <summary>
    ''' An empty value turns tracing off; otherwise it is matched, ignoring case, as a substring of
    ''' the Section or Entry in ReadText and WriteText.
    ''' </summary>
    Private MyTraceString As String = ""

    Protected Friend Sub New(ConfigFileName As String)
        MyBase.New(ConfigFileName)

        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "ConfigXML-New", "Nam:'" + ConfigFileName + "'")

        ' Lines of the form key=value are read; a blank line, or one starting with ":" or ";", is
        ' skipped. For example "TraceString = Port" gives key "TRACESTRING" and value "Port". Any
        ' error while reading is swallowed and tracing stays off.
        Dim DebugFileName = "D:\CONFIG.DEB"
        Dim F As Integer = 0
        Try
            If (Dir(DebugFileName)) <> "" Then
                F = FreeFile()
                FileOpen(F, DebugFileName, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
                Dim Line As String
                Do Until EOF(F)
                    Line = LineInput(F)
                    Line = Trim(Line)
                    If Line <> "" And Left(Line, 1) <> ":" And Left(Line, 1) <> ";" Then
                        Dim key As String = ""
                        Dim Value As String = ""

                        ' A line without "=" leaves key empty, so it cannot match TraceString.
                        Dim idx As Long = InStr(1, Line, "=", CompareMethod.Text)
                        If idx > 0 Then
                            key = UCase(Trim(Left(Line, CInt(idx - 1))))
                            Value = Trim(Mid(Line, CInt(idx + 1)))
                        End If
                        ' If several TraceString lines appear, the last one wins.
                        If UCase(key) = UCase("TraceString") Then MyTraceString = Value
                    End If
                Loop
                FileClose(F)
            End If
        Catch ex As Exception
        End Try
        If MyTraceString.Length > 0 Then LogCode.WriteConfigLog("ConfigXML-New-TraceString:'" + MyTraceString + "'")
    End Sub
    ''' <summary>
    ''' Errors are logged and shown in a message box rather than rethrown, so construction goes on
    ''' even when the file cannot be loaded.
    ''' </summary>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Try
            Xml = New XmlDocument

            If Not ConfigFileInfo.Directory.Exists Then
                LogCode.WriteConfigLog("ConfigXML-Initialize-Creating '" + ConfigFileInfo.DirectoryName + "'")
                ConfigFileInfo.Directory.Create()
            End If

            LoadXml()
        Catch ex As Exception
            LogCode.WriteConfigLog("ConfigXML-Initialize-ex:'" + ex.Message + "'")
            MsgBox(String.Format("Error in Config::Initialize({0})", ConfigFileInfo.FullName) & "-ex:'" + ex.Message + "'")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the element at Section/Entry and creates any missing levels. A newly created target
    ''' gets DefaultValue as its text and is saved. When bDeleteFlag is set, nothing is created, the
    ''' target's children are removed, and Nothing is returned.
    ''' </summary>
    Private Function OpenConfig(Section As String, Entry As String, DefaultValue As String, Optional bDeleteFlag As Boolean = False) As XmlElement
        Dim RetElement As XmlElement = Nothing

        ' While Dirty is still set from an earlier change that no save cleared, the in-memory
        ' document is replaced from disk before the walk.
        If Dirty Then LoadXml()

        ' Anchor the node with the OWNER's config section.
        ' Joins the two parts with exactly one slash. For example, Section "A/B" and Entry "/C"
        ' give "A/B/C".
        If Right(Section, 1) <> "/" Then Section = Section + "/"
        If Left(Entry, 1) = "/" Then Entry = Mid(Entry, 2)
        Dim PathString = Section + Entry

        ' Now step through all the dirs in the path and either 
        ' add & anchor or walk on into the existing nodes
        ' until we get all the way to the node we want.
        Dim StepNode As XmlNode = Nothing
        Dim NextNode As XmlNode = Nothing

        Dim RemainderPath = PathString
        Dim LeftMostEntry As String
        Dim nSlash As Integer
        ' Walk from the root one segment at a time: Section "A" with Entry "B/C" visits A, then B,
        ' then C. Each segment is passed to SelectSingleNode, so it is read as an XPath relative
        ' to the current node, and the first matching child is used.
        StepNode = Xml.DocumentElement

        While RemainderPath <> ""
            nSlash = InStr(RemainderPath, "/")
            If nSlash > 0 Then
                LeftMostEntry = Left(RemainderPath, nSlash - 1)
                RemainderPath = Mid(RemainderPath, nSlash + 1)
            Else
                LeftMostEntry = RemainderPath
                RemainderPath = ""
            End If
            NextNode = StepNode.SelectSingleNode(LeftMostEntry)

            If NextNode Is Nothing Then
                If Not bDeleteFlag Then
                    ' Only create to the level of the value being deleted.
                    Dim NewElement = Xml.CreateElement(LeftMostEntry)
                    ' New elements are appended as the last child and set Dirty, which makes the
                    ' save below happen.
                    StepNode.AppendChild(NewElement)
                    Dirty = True
                    StepNode = NewElement
                Else
                    ' Nothing to delete below a missing node.
                    StepNode = Nothing
                    Exit While
                End If
            Else
                StepNode = NextNode
            End If
        End While

        Dim TextNode As XmlText
        If StepNode IsNot Nothing Then
            ' When deleting, every child of the target is removed (text and elements), but the
            ' target element itself stays.
            ' A copy of the child list, so that removing a child does not end the loop.
            For Each xnode As XmlNode In StepNode.ChildNodes.Cast(Of XmlNode).ToArray()
                If Not bDeleteFlag Then
                    If xnode.NodeType = XmlNodeType.Text Then
                        TextNode = xnode
                        Exit For
                    End If
                Else
                    xnode.ParentNode.RemoveChild(xnode)
                    Dirty = True
                End If
            Next
        End If
        ' In read and write mode Dirty here means that levels were just created, so the default
        ' text is attached to the new element before saving.
        If Dirty Then
            If Not bDeleteFlag Then
                TextNode = StepNode.OwnerDocument.CreateTextNode(DefaultValue)
                StepNode.AppendChild(TextNode)
            End If
            ' The temporary file must be larger than 40 bytes before it replaces the live file.
            SaveXml(40)
        End If

        If Not bDeleteFlag Then RetElement = StepNode

        Return RetElement
    End Function
    ''' <summary>
    ''' A missing entry is created with DefaultValue and saved, so the default is returned and also
    ''' written to disk. The result is trimmed. Any exception is logged and gives "".
    ''' </summary>
    Public Overrides Function ReadText(Section As String, Entry As String, DefaultValue As String) As String
        SyncLock Me
            Dim XmlEntryElement As XmlElement = Nothing
            Dim RetString As String = ""
            Try
                XmlEntryElement = OpenConfig(Section, Entry, DefaultValue)
                RetString = GetTextNodeText(XmlEntryElement).Trim
            Catch ex As System.Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "ConfigXML-ReadText", "Sec:'" + Section + "' Ent:'" + Entry + "' Dft:'" + DefaultValue + "'  ex:'" + ex.Message + "'")
            End Try

            If MyTraceString.Length > 0 Then
                ' Tracing matches, ignoring case, when either the Section or the Entry contains
                ' the trace string.
                Dim bDebug As Boolean = (UCase(Section).Contains(UCase(MyTraceString)) Or UCase(Entry).Contains(UCase(MyTraceString)))
                If bDebug Then LogCode.WriteConfigLog("ReadText-'" + MyTraceString + "' = '" + RetString + "'  ('" + Section + "' '" + Entry + "', " + " '" + ConfigFileInfo.FullName + "')")
            End If

            ReadText = RetString
        End SyncLock
    End Function
    ''' <summary>
    ''' A missing path is created with an empty text node and saved before it is returned.
    ''' </summary>
    Public Overrides Function ReadElement(Section As String, Entry As String) As XmlElement
        SyncLock Me
            Dim XmlEntryElement = OpenConfig(Section, Entry, "")
            Return XmlEntryElement
        End SyncLock
    End Function
    ''' <summary>
    ''' Removes the target's children but keeps the element; always returns "".
    ''' </summary>
    Public Overrides Function DeleteElement(Section As String, Entry As String) As String
        SyncLock Me
            OpenConfig(Section, Entry, "", True)
            Return ""
        End SyncLock
    End Function

    Public Function GetTextNodeText(EntryNode As XmlNode) As String
        ' Generic routine to find and return the text of first text node below the given node.
        Dim TextNode = GetTextNode(EntryNode)
        Dim RetString As String
        ' A node with no direct text child yields "" rather than Nothing.
        If TextNode Is Nothing Then
            RetString = ""
        Else
            RetString = TextNode.Value
        End If
        Return RetString
    End Function
    ''' <summary>
    ''' Changes only the in-memory tree and leaves Dirty alone; WriteText saves right after calling
    ''' this.
    ''' </summary>
    Public Sub SetTextNodeText(EntryElement As XmlElement, Value As String)
        Dim TextNode = GetTextNode(EntryElement)
        If TextNode Is Nothing Then
            TextNode = EntryElement.OwnerDocument.CreateTextNode(Value)
            EntryElement.AppendChild(TextNode)
        Else
            ' The value is assigned only when it differs from the current text.
            If Value <> TextNode.Value Then TextNode.Value = Value
        End If
    End Sub
    ''' <summary>
    ''' Looks only at direct children and returns the first node of type Text. CDATA and whitespace
    ''' nodes have other node types, so they are passed over.
    ''' </summary>
    Private Function GetTextNode(Node As XmlNode) As XmlText
        Dim RetNode As XmlText = Nothing
        For Each xnode As XmlNode In Node.ChildNodes
            If xnode.NodeType = XmlNodeType.Text Then
                RetNode = xnode
                Exit For
            End If
        Next
        Return RetNode
    End Function
    ''' <summary>
    ''' BackupControl is also the minimum size that SaveXml demands: with 0, any non-empty temp file
    ''' is accepted. OpenConfig may already have saved once when it created the entry, and this
    ''' saves again with the new value.
    ''' </summary>
    Public Overrides Sub WriteText(Section As String, Entry As String, Value As String, Optional BackupControl As Long = 0)
        SyncLock Me
            Dim XmlEntryElement = OpenConfig(Section, Entry, Value)

            ' SetText
            SetTextNodeText(XmlEntryElement, Value)

            ' BackupXml runs only after a successful save, and only for a positive BackupControl.
            If SaveXml(BackupControl) = 0 Then
                If BackupControl > 0 Then
                    BackupXml(BackupControl)
                End If
            End If
            If MyTraceString.Length > 0 Then
                Dim bDebug As Boolean = (UCase(Section).Contains(UCase(MyTraceString)) Or UCase(Entry).Contains(UCase(MyTraceString)))
                If bDebug Then LogCode.WriteConfigLog("WriteText-'" + MyTraceString + "' = '" + Value + "'  ('" + Section + "' '" + Entry + "', " + " '" + ConfigFileInfo.FullName + "')")
            End If

        End SyncLock ' on Me
    End Sub
    ''' <summary>
    ''' Returns True only when the file loaded and has a root element. On failure the error is
    ''' logged, False is returned, and Dirty keeps its value.
    ''' </summary>
    Private Function LoadXml() As Boolean
        SyncLock Me
            Dim fs As System.IO.FileStream = Nothing
            Dim FNam As String = "unknown"
            Try
                FNam = ConfigFileInfo.FullName
                fs = OpenFileStream()

                FNam = fs.Name
                Xml.Load(fs)

                CloseFileStream(fs)
                fs = Nothing

                Dirty = False

                LoadXml = (Xml.DocumentElement IsNot Nothing)
            Catch ex As Exception
                LoadXml = False
                LogCode.WriteConfigLog("LoadXML-Nam:'" + FNam + "'-ex:'" + ex.Message + "'")
            End Try
            ' Closes the stream when Load threw after it was opened; on success fs is already
            ' Nothing.
            Try
                If Not IsNothing(fs) Then CloseFileStream(fs)
                fs = Nothing
            Catch ex As Exception

            End Try
        End SyncLock

    End Function

    Private Function SaveXml(lMinSize As Long) As Integer
        ' Returns 0 for success, else error..
        ' Tries to write to a .TEMP file first, and then copys that to the actual file name IF and ONLY IF
        ' the .TEMP file exists and has size > lMinSize.
        SyncLock Me
            Dim nRetVal As Integer = -1
            ' SyncLock is re-entrant for the thread holding the lock, so this inner lock and
            ' callers that already hold Me do not block.
            SyncLock Me
                Dim BackupName As String = ""

                Dim TempFileInfo As FileInfo = Nothing
                Dim BackupInfo As FileInfo = Nothing
                Dim TempName As String = ""
                Try
                    TempName = ConfigFileInfo.FullName + ".TEMP"
                    TempFileInfo = New FileInfo(TempName)
                    ' A leftover .TEMP file from an earlier attempt is removed first, so the
                    ' Exists and Length checks below see only this save.
                    If TempFileInfo.Exists Then TempFileInfo.Delete()

                    ' PRINT ALL XML TO DISK
                    Xml.Save(TempName)

                    TempFileInfo.Refresh()
                    If TempFileInfo.Exists Then
                        ' The size check is strict: with lMinSize 40, a 40-byte temp file is
                        ' rejected, the live file is untouched, and -1 is returned.
                        If TempFileInfo.Length() > lMinSize Then
                            BackupName = ConfigFileInfo.FullName + Me.BackupNameExtension
                            TempFileInfo.CopyTo(BackupName, True)
                            BackupInfo = New FileInfo(ConfigFileInfo.FullName + BackupNameExtension)
                            ' The live file is replaced only when the backup copy has the same
                            ' length as the temp file, so a matching backup exists before the old
                            ' file is deleted.
                            If BackupInfo.Length = TempFileInfo.Length Then
                                ' good
                                If ConfigFileInfo.Exists Then ConfigFileInfo.Delete()
                                ConfigFileInfo.Refresh()
                                TempFileInfo.MoveTo(ConfigFileInfo.FullName)
                                ConfigFileInfo.Refresh()
                                ' The write time of the new file is recorded and Dirty is cleared
                                ' only on this path; every failure leaves Dirty as it was.
                                LastWriteDateTime = ConfigFileInfo.LastWriteTime
                                Dirty = False

                                nRetVal = 0
                            Else
                                LogCode.WriteConfigLog("SaveXML-SaveFail:'" + BackupName + "'  (" + _
                                                BackupInfo.Length.ToString("0") + " vs " + _
                                                TempFileInfo.Length.ToString("0") + ")")
                            End If
                        Else
                            LogCode.WriteConfigLog("SaveXML-SaveFail:'" + TempName + "'  (" + _
                                            TempFileInfo.Length.ToString("0") + " vs " + _
                                            lMinSize.ToString("0") + ")")
                        End If
                    Else
                        LogCode.WriteConfigLog("SaveXML-SaveFail:'" + TempName + "'")
                    End If
                Catch ex As System.Exception
                    LogCode.WriteConfigLog("SaveXML-ex:'" + ex.Message + "'")
                Finally
                    TempFileInfo = Nothing
                    BackupInfo = Nothing
                End Try
            End SyncLock
            Return nRetVal
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns 0 for any input and touches no file.
    ''' </summary>
    Private Function BackupXml(lMinSize As Long) As Integer
        SyncLock Me
            Return 0
        End SyncLock
    End Function
End Class
