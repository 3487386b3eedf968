Imports Xunit

''' <summary>
''' The rules recording and its schedule rest on.
''' </summary>
Public Class RecordingTests

    <Fact>
    Public Sub RecordingFilenameHoldsChannelProgrammeAndNoForbiddenCharacters()
        Dim withName As String = generic.GetRecordingFilename("BBC One", "News", "ts")
        Dim withoutName As String = generic.GetRecordingFilename("BBC One", "", "mp4")
        Dim awkward As String = generic.GetRecordingFilename("UK: BBC|One", "News, Sport/Weather's", "ts")

        ' The name is "[Stingray] ", the date and time with dashes in place of colons, " - ", the
        ' channel, and the programme in brackets, then the extension.
        Assert.Matches("^\[Stingray\] \d{4}-\d{2}-\d{2} \d{2}-\d{2}-\d{2} - BBC One \(News\)\.ts$", withName)
        ' With no programme name, the brackets are left out altogether.
        Assert.EndsWith(" - BBC One.mp4", withoutName)
        ' Worked example: ":" and "|" are dropped, "," becomes a space (hence two spaces before
        ' Sport), "/" becomes "_" and the apostrophe is dropped.
        Assert.EndsWith(" - UK BBCOne (News  Sport_Weathers).ts", awkward)
        ' "\" becomes "_", while "?", "<", ">", "*" and the double quotes are dropped.
        Assert.EndsWith(" - Sky_News (Who Live Special).ts", generic.GetRecordingFilename("Sky\News", "Who? <Live> *""Special""*", "ts"))
    End Sub

    <Fact>
    Public Sub PostRecordActionsAndRecorderStatesConvert()
        Dim actions = {"Nothing", "Alert", "Shutdown Computer", "Put Computer to Sleep"}

        ' Codes "0" to "3" and the four action names convert into each other in the same order.
        Assert.Equal(actions, {"0", "1", "2", "3"}.Select(Function(c) generic.ConvertPostRecord(c, "FromNumber")))
        Assert.Equal({"0", "1", "2", "3"}, actions.Select(Function(a) generic.ConvertPostRecord(a, "ToNumber")))
        ' An unknown code gives Nothing rather than an exception or a default action.
        Assert.Null(generic.ConvertPostRecord("9", "FromNumber"))
        ' Only the codes shown are checked: "0", "3" and "7" give these state names, and "8" gives
        ' Nothing.
        Assert.Equal({"NothingSpecial", "Playing", "Error"}, {"0", "3", "7"}.Select(Function(s) generic.ReturnRecorderState(s)))
        Assert.Null(generic.ReturnRecorderState("8"))
    End Sub

    <Fact>
    Public Sub ScheduleIndexIsFoundByHash()
        ' The schedule store is shared, so it is cleared first; GetScheduleIndex gives the
        ' zero-based position of the matching hash.
        Dim schedule = recordingschedulestore.Instance.RecordingScheduleList
        schedule.Clear()
        For Each hash In {"a", "b", "c"}
            schedule.Add(New recordscheduleitem With {.ScheduleHash = hash})
        Next

        Assert.Equal(2, generic.GetScheduleIndex("c"))
        Assert.Equal(1, generic.GetScheduleIndex("b"))
    End Sub

    <Fact>
    Public Sub ANewScheduleIsValidWhenItDoesNotClash()
        Dim schedule = recordingschedulestore.Instance.RecordingScheduleList
        schedule.Clear()
        Dim start As Date = Today.AddDays(1).AddHours(20)
        ' The arguments are user, start, stop, channel, post-record code (2 is "Shutdown
        ' Computer"), programme name and stream id.
        Dim item = generic.CreateScheduleToValidate("user", CStr(start), CStr(start.AddHours(1)), "BBC One", 2, "News", "101")

        Assert.Equal(("BBC One", "Shutdown Computer", "101"), (item.ChannelName, item.PostRecordActionString, item.StreamId))
        ' The hash comes from the user, this machine's name, the start, the stop and the channel,
        ' so the programme name and stream id do not change it.
        Assert.Equal(generic.GenerateUuidFromStrings("user", Environment.MachineName, CStr(start), CStr(start.AddHours(1)), "BBC One").ToString, item.ScheduleHash)
        Dim onEmpty = generic.IsScheduleValid(item)
        ' With nothing else scheduled, the item is valid and its start is unchanged.
        Assert.Equal((True, CStr(start)), (onEmpty.Result, onEmpty.NewStartDateTime))

        ' Back to back with an earlier recording: the new one starts 10 seconds after it ends.
        schedule.Add(New recordscheduleitem With {.ScheduleHash = "x", .DateTimeStart = CStr(start.AddHours(-1)), .DateTimeStop = CStr(start)})
        ' "y" starts two hours after the new item ends, so it does not touch its window.
        schedule.Add(New recordscheduleitem With {.ScheduleHash = "y", .DateTimeStart = CStr(start.AddHours(3)), .DateTimeStop = CStr(start.AddHours(4))})
        Dim afterAnother = generic.IsScheduleValid(item)
        ' Only the start moves; the stop stays at the original end time.
        Assert.Equal((True, CStr(start.AddSeconds(10)), CStr(start.AddHours(1))), (afterAnother.Result, afterAnother.NewStartDateTime, afterAnother.NewStopDateTime))
        ' Cleared again so later tests that use the shared schedule do not see these items.
        schedule.Clear()
    End Sub

End Class
