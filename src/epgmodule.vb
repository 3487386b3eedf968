Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Module epgmodule

    Public Enum EpgMode
        NowNext = 0
        Day = 1
    End Enum

    Public Enum EpgSearchMode
        TitleOnly = 0
        DescriptionOnly = 1
        Both = 2
    End Enum

    Public Function GetEPGFilename(ident As String)
        For Each record In epg_available_store.Instance.EPGAvailableList
            If record.identifier = ident Then
                Return record.target_filename
            End If
        Next
    End Function

    Public Function GetProgrammes(filePath As String, targetChannel As String, mode As EpgMode, targetDate As DateTime) As ObservableCollection(Of epg_programme)
        Dim programmes As New ObservableCollection(Of epg_programme)

        If Not File.Exists(filePath) Then
            Return programmes
        End If

        Try
            ' 1. Prepare Date Variables
            Dim isAlpha As Boolean
            Dim targetDateOnly As Date = targetDate.Date

            ' The target point in time in UTC (to check against 'now < stop')
            Dim targetUtcTime As DateTimeOffset = targetDate.ToUniversalTime

            ' 2. File Stream Setup
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim stream As Stream = fs

                If filePath.EndsWith(".gz", StringComparison.OrdinalIgnoreCase) Then
                    stream = New GZipStream(fs, CompressionMode.Decompress)
                    isAlpha = False
                Else
                    isAlpha = True
                End If

                ' 3. XML Reader Configuration
                Dim settings As New XmlReaderSettings With {
            .IgnoreWhitespace = True
        }
                settings.DtdProcessing = DtdProcessing.Parse
                settings.XmlResolver = Nothing

                Using reader As XmlReader = XmlReader.Create(stream, settings)
                    While reader.Read()

                        ' Check for Element with target Channel
                        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "programme" AndAlso reader.GetAttribute("channel") = targetChannel Then

                            ' --- SAFE DATE PARSING ---
                            Dim progStart As DateTimeOffset = ParseXmltvDateTime(reader.GetAttribute("start"))
                            Dim progEnd As DateTimeOffset = ParseXmltvDateTime(reader.GetAttribute("stop"))

                            Dim progStartUTC As DateTimeOffset = progStart.ToUniversalTime
                            Dim progEndUTC As DateTimeOffset = progEnd.ToUniversalTime

                            ' --- FILTERING LOGIC ---
                            Dim includeProg As Boolean = False

                            If mode = EpgMode.NowNext Then
                                ' Strict Logic: Current Time is between Start and Stop
                                ' Note: Checks 'Now < Stop' to prevent adding the program that just finished.
                                Dim isCurrent As Boolean = (targetUtcTime >= progStartUTC) AndAlso (targetUtcTime < progEndUTC)

                                ' Special Case: If we have exactly 1 programme, and it matches the target date 
                                ' (even if not currently broadcasting), treat as Now.
                                Dim isTruncatedCase As Boolean = (programmes.Count = 1) AndAlso (progStart.Date = targetDateOnly)

                                If isCurrent OrElse isTruncatedCase Then
                                    includeProg = True
                                End If

                            ElseIf mode = EpgMode.Day Then
                                ' Logic: Get all shows for the target date.

                                ' 1. Must match the requested date (ignore yesterday's shows spanning into today)
                                If progStart.Date = targetDateOnly Then

                                    ' 2. If the requested date is TODAY, don't show past shows (Standard EPG behavior)
                                    If targetDate.Date = Today Then
                                        includeProg = (progEndUTC > targetUtcTime)
                                    Else
                                        ' Future or Past date requested: Show everything on that date
                                        includeProg = True
                                    End If
                                End If
                            End If

                            ' Add to collection if passed criteria
                            If includeProg = True Then
                                programmes.Add(ParseProgrammeNode(reader.ReadSubtree, isAlpha, False))

                                ' Optimization for NowNext: Stop after finding Now and Next
                                If mode = EpgMode.NowNext AndAlso programmes.Count = 2 Then
                                    Exit While
                                End If
                            End If

                            ' Optimization for Day: Since XML is chronological, stop if we've passed the target date
                            If mode = EpgMode.Day Then
                                If progStart.Date > targetDateOnly Then
                                    Exit While
                                End If
                            End If
                        End If
                    End While
                End Using
                If stream IsNot fs Then
                    stream.Dispose()
                End If
            End Using
            ' sort by start_epoch
            Return New ObservableCollection(Of epg_programme)(programmes.OrderBy(Function(p) p.StartEpoch))

        Catch ex As Exception
            ' return whatever was gathered, in start order
            Return New ObservableCollection(Of epg_programme)(programmes.OrderBy(Function(p) p.StartEpoch))
        End Try
    End Function

    Private Function ParseXmltvDateTime(raw As String) As DateTimeOffset
        ' Expected format: "yyyyMMddHHmmss +hhmm"
        Dim s As String = raw.Trim()
        Dim datePart As String = s.Substring(0, 14) ' "yyyyMMddHHmmss"
        Dim offsetPart As String = s.Substring(15).Trim() ' "+hhmm" or "-hhmm"

        ' 1. Parse Date
        Dim dt As DateTime = DateTime.ParseExact(datePart, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)

        ' 2. Parse Offset
        ' Standard parsing requires "+HH:MM", we have "+HHMM"
        ' We manually calculate the TimeSpan
        Dim sign As Integer = If(offsetPart.StartsWith("-"), -1, 1)
        Dim hours As Integer = Integer.Parse(offsetPart.Substring(1, 2))
        Dim minutes As Integer = Integer.Parse(offsetPart.Substring(3, 2))

        Dim offset As New TimeSpan(sign * hours, sign * minutes, 0)

        Return New DateTimeOffset(dt, offset)
    End Function


    Private Function ParseProgrammeNode(ByVal subReader As XmlReader, isAlpha As Boolean, isSearchMode As Boolean) As epg_programme
        Dim prog As New epg_programme
        Dim epg_start_epoch As String
        Dim epg_stop_epoch As String

        ' Read the <programme> start tag so we can access attributes
        subReader.Read()
        ' Read the start datetime and stop datetime strings from node attributes
        ' Format of both of the following datetime strings will be "yyyyMMddHHmmss +hhmm"
        Dim strStart As String = subReader.GetAttribute("start")
        Dim strStop As String = subReader.GetAttribute("stop")
        ' if its an alpha_database
        If isAlpha Then
            epg_start_epoch = subReader.GetAttribute("start_timestamp")
            epg_stop_epoch = subReader.GetAttribute("stop_timestamp")
        Else
            ' means its an xmltv_database
            Dim xmltvStart As DateTime
            Dim xmltvStop As DateTime

            ' convert string to actual date
            xmltvStart = ConvertToDateTime(strStart.Substring(0, 14))
            xmltvStop = ConvertToDateTime(strStop.Substring(0, 14))

            ' convert to unix epoch time
            epg_start_epoch = TimeToUnixUTC(xmltvStart)
            epg_stop_epoch = TimeToUnixUTC(xmltvStop)
        End If
        ' store unix epoch time
        prog.StartEpoch = epg_start_epoch
        prog.StopEpoch = epg_stop_epoch
        ' Extract HH:mm for display
        If Not String.IsNullOrEmpty(strStart) AndAlso strStart.Length >= 12 Then
            prog.StartTime = $"{strStart.Substring(8, 2)}:{strStart.Substring(10, 2)}"
        End If

        If Not String.IsNullOrEmpty(strStop) AndAlso strStop.Length >= 12 Then
            prog.StopTime = $"{strStop.Substring(8, 2)}:{strStop.Substring(10, 2)}"
        End If

        ' Read sub elements (title, desc) until we reach the end of the programme element
        Do While Not subReader.EOF
            If subReader.NodeType = XmlNodeType.Element Then
                Select Case subReader.Name
                    Case "title"
                        prog.ProgrammeName = subReader.ReadElementContentAsString()
                    Case "desc"
                        prog.ProgrammeDescription = subReader.ReadElementContentAsString()
                    Case Else
                        ' Skip other sub-elements (category, credits, etc.)
                        subReader.Read()
                End Select
            Else
                subReader.Read()
            End If
        Loop

        ' if coming from search then convert to 'dd/MM/yyyy HH:mm' format
        If isSearchMode = True Then
            prog.StartTime = UnixToTimeUTC(prog.StartEpoch)
            prog.StartTime = RemoveSeconds(prog.StartTime)
            prog.StopTime = UnixToTimeUTC(prog.StopEpoch)
            prog.StopTime = RemoveSeconds(prog.StopTime)
        End If

        Return prog
    End Function

    Public Function IsEPGAvailable(strIdentifier As String) As Boolean
        For Each row In epg_available_store.Instance.EPGAvailableList
            If row.identifier = strIdentifier Then
                Return row.CanBeUsed
            End If
        Next
        Return False
    End Function

    Private Function ConvertToDateTime(strDateTime As String) As Date
        ' datetime string should be in the following format:
        ' like this: "20250420202500"

        Return DateTime.ParseExact(strDateTime, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
    End Function

    Public Function SearchProgrammes(filePath As String, searchText As String, searchMode As EpgSearchMode) As ObservableCollection(Of epg_programme)
        Dim matchingProgrammes As New List(Of epg_programme)

        If Not File.Exists(filePath) Then
            Return New ObservableCollection(Of epg_programme)
        End If

        ' Get the current Unix time (seconds since epoch) to filter out programmes that have already passed.
        Dim currentEpochTime As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim searchTextLower As String = searchText.ToLower().Trim()

        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim stream As Stream = fs
            Dim isAlpha As Boolean = True ' Default to True (e.g. alpha_database.xml)

            If filePath.EndsWith(".gz", StringComparison.OrdinalIgnoreCase) Then
                stream = New GZipStream(fs, CompressionMode.Decompress)
                isAlpha = False
            End If

            Dim settings As New XmlReaderSettings With {
                .IgnoreWhitespace = True,
                .DtdProcessing = DtdProcessing.Parse,
                .XmlResolver = Nothing
            }

            Using reader As XmlReader = XmlReader.Create(stream, settings)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "programme" Then

                        ' Read the channel attribute before reading subtree (optimization/safety)
                        Dim channelId As String = reader.GetAttribute("channel")

                        ' Use helper to parse the programme content
                        Dim prog As epg_programme = ParseProgrammeNode(reader.ReadSubtree(), isAlpha, True)
                        ' The helper doesn't set the Channel ID property of the object, so we do it here.
                        prog.EPGId = channelId

                        ' Filter: Only include programmes that have not yet ended.
                        ' We check the EndEpoch against the current time.
                        Dim endEpoch As Long = 0
                        Long.TryParse(prog.StopEpoch, endEpoch)

                        If endEpoch > currentEpochTime Then
                            ' It's a future (or currently) programme, check match
                            Dim titleMatch As Boolean = If(prog.ProgrammeName?.ToLower().Contains(searchTextLower), False)
                            Dim descMatch As Boolean = If(prog.ProgrammeDescription?.ToLower().Contains(searchTextLower), False)
                            Dim isMatch As Boolean = False

                            Select Case searchMode
                                Case EpgSearchMode.TitleOnly
                                    isMatch = titleMatch
                                Case EpgSearchMode.DescriptionOnly
                                    isMatch = descMatch
                                Case EpgSearchMode.Both
                                    isMatch = titleMatch OrElse descMatch
                            End Select

                            If isMatch Then
                                If isAlpha = False Then ' meaning its an xmltv file
                                    ' Check that the returned channel is supported
                                    If SupportedChannel(prog.EPGId) Then matchingProgrammes.Add(prog)
                                Else
                                    matchingProgrammes.Add(prog)
                                End If
                            End If
                        End If
                    End If
                End While
            End Using
            If stream IsNot fs Then
                stream.Dispose()
            End If
        End Using
        Return New ObservableCollection(Of epg_programme)(matchingProgrammes.OrderBy(Function(p) p.StartEpoch))
    End Function

    Public Function RemoveSeconds(originalDate As String) As String
        Dim dt As DateTime = DateTime.Parse(originalDate)
        Return dt.ToString("dd/MM/yyyy HH:mm")
    End Function

    Public Function SupportedChannel(strExternalChannel As String) As Boolean
        For Each row In epg_mapping_store.Instance.EPGMappingList
            If row.external_channel_name = strExternalChannel Then
                Return True
            End If
        Next
        Return False ' Return false if none are found
    End Function


    Public Sub AttemptScheduleAdd(prog As epg_programme, chan As channel)

        Dim scheduleAlreadyStarted As Boolean = False
        ' if date is in the past then do not add
        If UnixToTimeNotUTC(prog.StartEpoch) < Now Then
            If ShowMessageBoxYesNo("This programme has already started, start recording now?") = True Then
                If CType(Application.Current.MainWindow, MainWindow).recordingTimer.IsEnabled = True Then
                    If ShowMessageBoxYesNo("You are currently recording, record this instead?") = True Then
                        AddAlreadyStarted(prog)
                        scheduleAlreadyStarted = True
                    Else
                        Exit Sub
                    End If
                Else
                    AddAlreadyStarted(prog)
                    scheduleAlreadyStarted = True
                End If
            Else
                Exit Sub
            End If
        End If

        Dim objuserdetails As userdetails = CType(Application.Current, Application).userprofile
        ' create a new schedule item to be validated - record type will always be 'S' here
        Dim scheduleItemToValidate As recordscheduleitem = CreateScheduleToValidate(objuserdetails.Username, CStr(UnixToTimeNotUTC(prog.StartEpoch)), CStr(UnixToTimeNotUTC(prog.StopEpoch)), chan.ChannelName, 0, prog.ProgrammeName, chan.StreamID)
        ' validate
        Dim v As schedulevalidatorresult = IsScheduleValid(scheduleItemToValidate)
        If v.Result = True Then
            scheduleItemToValidate.DateTimeStart = v.NewStartDateTime
            scheduleItemToValidate.DateTimeStop = v.NewStopDateTime
            ' always set record type to 'S'
            scheduleItemToValidate.RecordType = "S"
            AddToSchedule(scheduleItemToValidate)
            ' check if post record action is required
            If scheduleAlreadyStarted = False Then
                If ShowMessageBoxYesNo("Do you want to change the Post Recording Action for this newly added recording?") = True Then
                    ' if we just added an extra record but not stopping the currently running one then we have to edit the schedule to set the PostRecordAction
                    Dim w = New recman(MainWindow.currentlyRecording, recordingschedulestore.Instance, objuserdetails, "EDIT", Nothing, scheduleItemToValidate)
                    w.ShowDialog()
                End If
            End If
        End If
    End Sub

    Private Sub AddAlreadyStarted(prog As epg_programme)
        Dim progStart As Date = UnixToTimeNotUTC(prog.StartEpoch)
        progStart = Now.AddSeconds(5)
        prog.StartEpoch = TimeToUnixNotUTC(progStart)
    End Sub

End Module
