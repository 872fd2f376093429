' Tests of DeviceControls through the HS4 API, called as a plug-in calls it, on the stand-in HS4 host with the
' devices that each test puts in, and a temporary folder of its own for the INI file.

Public Class Hs4Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, so INI files never carry over between
    ''' tests.
    ''' </summary>
    Private ReadOnly IniFolder As String = Directory.CreateTempSubdirectory("tenGlobalMethods").FullName
    ''' <summary>
    ''' The host reads and writes its INI files, tenDeviceStates.ini among them, inside IniFolder.
    ''' </summary>
    Private ReadOnly hs4 As New StandIn.Hs4Host(IniFolder)
    ''' <summary>
    ''' Switch and Dimmer are the host's own feature objects, so the tests read and set Value on
    ''' them directly.
    ''' </summary>
    Private ReadOnly Switch As HsFeature
    Private ReadOnly Dimmer As HsFeature

    Public Sub New()

        'Device 10 "Upstairs Den Lamp" with an on/off Switch (11) and a Dimmer (12); categories Lights and Switches

        hs4.Add(New HsDevice With {.Ref = 10, .Name = "Lamp", .Location = "Den", .Location2 = "Upstairs"})
        ' The Switch takes only 0 (Off) and 100 (On).
        Switch = AddFeature(11, "Switch", NewControl(0, "Off", EControlUse.Off), NewControl(100, "On", EControlUse.On))
        ' The Dimmer takes 0 (Off), 99 (On) and anything from 1 to 98 (Dim), so a value such as 40
        ' counts as dimmed, not off.
        Dimmer = AddFeature(12, "Dimmer", NewControl(0, "Off", EControlUse.Off), NewControl(99, "On", EControlUse.On),
                            New StatusControl With {.TargetRange = New ValueRange(1, 98), .Label = "Dim", .ControlUse = EControlUse.Dim})
        hs4.AddCategory("1", "Lights", 11, 12)
        ' Ref 11 is in both categories and 12 is only in Lights; the category tests rely on this
        ' split.
        hs4.AddCategory("2", "Switches", 11)

    End Sub

    ''' <summary>
    ''' xUnit calls Dispose after each test, so the folder goes with the test that made it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        'Removes the test's INI folder

        Directory.Delete(IniFolder, True)

    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Every feature gets Den, Upstairs and parent 10, so its full name is Upstairs Den followed by
    ''' its Name.
    ''' </summary>
    Private Function AddFeature(Ref As Integer, Name As String, ParamArray Controls() As StatusControl) As HsFeature

        'Puts a feature of device 10, with these controls, into the host

        Dim Feature As New HsFeature With {.Ref = Ref, .Name = Name, .Location = "Den", .Location2 = "Upstairs", .AssociatedDevices = New HashSet(Of Integer) From {10}}
        Feature.StatusControls.AddRange(Controls)
        hs4.Add(Feature)
        Return Feature

    End Function

    ''' <summary>
    ''' TargetRange is left Nothing, so TakesValue compares exactly with Value.
    ''' </summary>
    Private Shared Function NewControl(Value As Double, Label As String, Optional Use As EControlUse = EControlUse.NotSpecified) As StatusControl

        'A control for one value

        Return New StatusControl With {.TargetValue = Value, .Label = Label, .ControlUse = Use}

    End Function

    Private Function Values() As Double()

        'The values of the Switch and the Dimmer

        Return {Switch.Value, Dimmer.Value}

    End Function

    ''' <summary>
    ''' Writing Value directly skips the controls, so a value that no control takes, such as 50 on
    ''' the Switch, can be set.
    ''' </summary>
    Private Sub SetValues(SwitchValue As Double, DimmerValue As Double)

        'Sets the Switch and the Dimmer as a device would

        Switch.Value = SwitchValue
        Dimmer.Value = DimmerValue

    End Sub

    ''' <summary>
    ''' File.WriteAllLines ends lines with Environment.NewLine, which is CR LF on Windows; removing
    ''' CR lets the expected vbLf strings match on any platform.
    ''' </summary>
    Private Function IniText() As String

        'The text of the saved states file, with line ends as vbLf

        Return File.ReadAllText(Path.Combine(IniFolder, "tenDeviceStates.ini")).Replace(vbCr, "")

    End Function

#End Region

#Region "On, Off and Dim"

    <Fact>
    Public Sub DeviceOn_TurnsFeaturesOnByRefListCategoryAndCategories()
        ' Ref 11 is sent its On control's value, 100, and the Dimmer is untouched.
        Assert.Equal("", DeviceOn(hs4, 11))
        Assert.Equal({100.0, 0.0}, Values)
        ' The Dimmer's On control is 99, not the top of its Dim range.
        Assert.Equal("", DeviceOn(hs4, New List(Of Integer) From {12}))
        Assert.Equal({100.0, 99.0}, Values)
        SetValues(0, 0)
        Assert.Equal("", DeviceOn(hs4, "Lights"))
        Assert.Equal({100.0, 99.0}, Values)
        SetValues(0, 0)
        ' An unknown category name is passed over without a failure, and the others are still
        ' switched.
        Assert.Equal("", DeviceOn(hs4, {"Unknown", "Switches", "Lights"}))
        Assert.Equal({100.0, 99.0}, Values)
    End Sub

    <Fact>
    Public Sub DeviceOff_TurnsFeaturesOffByRefListCategoryAndCategories()
        SetValues(100, 40)
        ' Only the Switch goes off; the Dimmer keeps 40.
        Assert.Equal("", DeviceOff(hs4, 11))
        Assert.Equal({0.0, 40.0}, Values)
        Assert.Equal("", DeviceOff(hs4, New List(Of Integer) From {12}))
        Assert.Equal({0.0, 0.0}, Values)
        SetValues(100, 40)
        Assert.Equal("", DeviceOff(hs4, "Lights"))
        Assert.Equal({0.0, 0.0}, Values)
        SetValues(100, 40)
        Assert.Equal("", DeviceOff(hs4, {"Switches", "Lights"}))
        Assert.Equal({0.0, 0.0}, Values)
    End Sub

    <Fact>
    Public Sub CheckFirst_LeavesAFeatureThatIsAlreadyInPlace()
        Dimmer.Value = 40
        ' With CheckFirst, a Dimmer at 40 does not read as off, so DeviceOn leaves it at 40.
        Assert.Equal("", DeviceOn(hs4, 12, CheckFirst:=True))
        Assert.Equal(40.0, Dimmer.Value)
        ' Without CheckFirst, the On value 99 is sent.
        Assert.Equal("", DeviceOn(hs4, 12))
        Assert.Equal(99.0, Dimmer.Value)
        ' A status that reads Off counts as off even when the value is not the Off control's
        Dim Heater As HsFeature = AddFeature(13, "Heater", NewControl(0, "Off", EControlUse.Off), NewControl(5, "Standby Off"))
        ' At value 5 the status label is Standby Off.
        Heater.Value = 5
        ' The status reads Off, so CheckFirst sends nothing.
        Assert.Equal("", DeviceOff(hs4, 13, CheckFirst:=True))
        Assert.Equal(5.0, Heater.Value)
        ' Without CheckFirst, the Off control's 0 is sent.
        Assert.Equal("", DeviceOff(hs4, 13))
        Assert.Equal(0.0, Heater.Value)
    End Sub

    <Fact>
    Public Sub OnAndOff_FallBackToAWholeWordLabelWhenNoControlHasTheUse()
        ' None of these controls has a use, so On and Off are found by label.
        Dim Relay As HsFeature = AddFeature(13, "Relay", NewControl(1, "Online"), NewControl(2, "Turn On"), NewControl(3, "Power Off"))
        ' Turn On is chosen over Online because On must be a whole word of the label.
        Assert.Equal("", DeviceOn(hs4, 13))
        Assert.Equal(2.0, Relay.Value)
        ' Power Off holds Off as a whole word, so 3 is sent.
        Assert.Equal("", DeviceOff(hs4, 13))
        Assert.Equal(3.0, Relay.Value)
        ' With UseControlLabel False the label search is skipped and the missing On control is
        ' reported.
        Assert.Equal("Could Not Find an ON Control for FeatureRef 13", DeviceOn(hs4, 13, UseControlLabel:=False))
    End Sub

    <Fact>
    Public Sub OnAndOff_ReportAMissingControlAndStillSwitchTheOthers()
        ' The Sensor's only control, Idle, has no use and no On or Off word.
        AddFeature(13, "Sensor", NewControl(0, "Idle"))
        ' Mixed puts the failing 13 before the Dimmer.
        hs4.AddCategory("3", "Mixed", 13, 12)
        Assert.Equal("Could Not Find an ON Control for FeatureRef 13", DeviceOn(hs4, 13))
        Assert.Equal("Could Not Find an OFF Control for FeatureRef 13", DeviceOff(hs4, 13))
        ' 13 fails, but 11 after it is still switched, and the list reports one general failure.
        Assert.Equal("At least one FeatureRef in the list of FeatureRefs failed", DeviceOn(hs4, New List(Of Integer) From {13, 11}))
        ' 13 fails and 12 still goes on, as the values below show.
        Assert.Equal("At least one Ref in the Category Mixed failed", DeviceOn(hs4, "Mixed"))
        Assert.Equal({100.0, 99.0}, Values)
        ' The Off call over Mixed and Lights fails on 13 yet turns 11 and 12 off; its text wraps
        ' the inner failure.
        Assert.Equal("DeviceOff for List of Refs Failed with: At least one Ref in the list of FeatureRefs failed", DeviceOff(hs4, {"Mixed", "Lights"}))
        Assert.Equal({0.0, 0.0}, Values)
        ' With CheckFirst an unknown ref is not off: DeviceOn sends nothing and DeviceOff reports it
        Assert.Equal("", DeviceOn(hs4, 99, CheckFirst:=True))
        Assert.Equal("Could Not Find an OFF Control for FeatureRef 99", DeviceOff(hs4, 99, CheckFirst:=True))
    End Sub

    <Fact>
    Public Sub DeviceDim_SetsAPercentOfTheDimRange()
        hs4.AddCategory("3", "Dimmers", 12)
        ' 100 percent gives the top of the Dim range, 98.
        Assert.Equal("", DeviceDim(hs4, 12, 100))
        Assert.Equal(98.0, Dimmer.Value)
        ' 0 percent gives the bottom of the range, 1.
        Assert.Equal("", DeviceDim(hs4, New List(Of Integer) From {12}, 0))
        Assert.Equal(1.0, Dimmer.Value)
        ' 25 percent gives 1 + 0.25 × (98 − 1) = 25.25, which is sent as 25.
        Assert.Equal("", DeviceDim(hs4, {"Dimmers"}, 25))
        Assert.Equal(25.0, Dimmer.Value)
        ' Lights also holds 11, which has no Dim control, so the category reports a failure; 12
        ' still gets 1 + 0.75 × 97 = 73.75, sent as 74.
        Assert.Equal("At least one Ref in the Category Lights failed", DeviceDim(hs4, "Lights", 75))
        Assert.Equal(74.0, Dimmer.Value)
        Assert.Equal("Could Not Find a  DIM Control for FeatureRef 11", DeviceDim(hs4, 11, 50))
    End Sub

    <Fact>
    Public Sub DeviceDim_RefusesAPercentOutsideTheRangeAndFindsARangeByItsDimLabel()
        ' A percent outside 0 to 100 is refused before anything is sent, so the Dimmer stays at 0.
        Assert.Equal("Percent not between 0.0 and 100.0. Percent: 101", DeviceDim(hs4, 12, 101))
        Assert.Equal("Percent not between 0.0 and 100.0. Percent: -1", DeviceDim(hs4, 12, -1))
        Assert.Equal(0.0, Dimmer.Value)
        ' Neither range has the Dim use, so one is found by label: Dimmer does not hold Dim as a
        ' whole word, while Dim Level does.
        Dim Fan As HsFeature = AddFeature(13, "Fan", New StatusControl With {.TargetRange = New ValueRange(0, 200), .Label = "Dimmer"},
                                          New StatusControl With {.TargetRange = New ValueRange(0, 255), .Label = "Dim Level"})
        Assert.Equal("", DeviceDim(hs4, 13, 100))
        ' 100 percent reaching 255 shows that the Dim Level range, 0 to 255, was used.
        Assert.Equal(255.0, Fan.Value)
    End Sub

#End Region

#Region "Toggle and Off Checks"

    <Fact>
    Public Sub ToggleDevice_SwitchesBetweenTwoValues()
        ' From 0, which is Value1, the toggle sends Value2, 100; the next call sends 0 back.
        Assert.Equal("", ToggleDevice(hs4, 11, 0, 100))
        Assert.Equal(100.0, Switch.Value)
        Assert.Equal("", ToggleDevice(hs4, 11, 0, 100))
        Assert.Equal(0.0, Switch.Value)
        Dimmer.Value = 40
        ' At 40, matching neither value, the toggle sends Value1, 99.
        Assert.Equal("", ToggleDevice(hs4, 12, 99, 0))
        Assert.Equal(99.0, Dimmer.Value)
        ' No Switch control takes 55, so the call is refused.
        Assert.Equal("Invalid Value1 parameter = 55", ToggleDevice(hs4, 11, 55, 0))
        Assert.Equal("Invalid Value2 parameter = 55", ToggleDevice(hs4, 11, 0, 55))
    End Sub

    <Fact>
    Public Sub ToggleDeviceOnOff_TurnsAnOffFeatureOnAndAnyOtherOff()
        ' The Switch at 0 is off, so it is turned on.
        Assert.Equal("", ToggleDeviceOnOff(hs4, 11))
        Assert.Equal(100.0, Switch.Value)
        Dimmer.Value = 40
        ' The Dimmer at 40 is not off, so it is turned off.
        Assert.Equal("", ToggleDeviceOnOff(hs4, 12))
        Assert.Equal(0.0, Dimmer.Value)
        ' The Sensor at 0 reads Off through its label but has no On control, so turning it on
        ' fails.
        AddFeature(13, "Sensor", NewControl(0, "Off"))
        Assert.Equal("ten.DeviceOn failed for DevRef 13", ToggleDeviceOnOff(hs4, 13))
        ' Unknown ref 99 returns the exception's text rather than throwing.
        Assert.StartsWith("Exception in ten.ToggleDeviceOnOff: ", ToggleDeviceOnOff(hs4, 99))
    End Sub

    <Fact>
    Public Sub IsOff_ReadsTheOffControlThenTheStatus()
        ' The Switch's Off control has 0, which is its current value.
        Assert.True(IsOff(hs4, 11))
        Switch.Value = 100
        Assert.False(IsOff(hs4, 11))
        ' The Heater has no control with the Off use, so its status label decides.
        Dim Heater As HsFeature = AddFeature(13, "Heater", NewControl(0, "Off"), NewControl(1, "Heat"))
        ' At value 0 the status shows Off.
        Assert.True(IsOff(hs4, 13))
        Heater.Value = 1
        ' At value 1 the status shows Heat, which is not off.
        Assert.False(IsOff(hs4, 13))
        ' An unknown ref is not off.
        Assert.False(IsOff(hs4, 99))
    End Sub

    <Fact>
    Public Sub AreAllOff_ChecksAListCategoryAndCategories()
        Assert.True(AreAllOff(hs4, New List(Of Integer) From {11, 12}))
        Assert.True(AreAllOff(hs4, "Lights"))
        Assert.True(AreAllOff(hs4, {"Switches", "Lights"}))
        ' 40 lies in the Dim range, so the Dimmer is not off.
        Dimmer.Value = 40
        Assert.False(AreAllOff(hs4, New List(Of Integer) From {11, 12}))
        Assert.False(AreAllOff(hs4, "Lights"))
        ' Switches holds only 11, which is still off.
        Assert.True(AreAllOff(hs4, "Switches"))
        Assert.False(AreAllOff(hs4, {"Switches", "Lights"}))
    End Sub

#End Region

#Region "Categories, Lists and Names"

    <Fact>
    Public Sub Categories_AreFoundByRefAndByName()
        ' Old holds unknown ref 99 and 11; the ids 1, 2 and 3 give the order of the names
        ' returned.
        hs4.AddCategory("3", "Old", 99, 11)
        Assert.Equal({"Lights", "Switches", "Old"}, GetCategoriesByRef(hs4, 11))
        Assert.Equal({"Lights"}, GetCategoriesByRef(hs4, 12))
        Assert.Equal({11, 12}, GetRefsByCategoryName(hs4, "Lights"))
        ' Ref 99 is dropped because the host does not hold it.
        Assert.Equal({11}, GetRefsByCategoryName(hs4, "Old"))
        ' An unknown category name gives an empty list, not an exception.
        Assert.Empty(GetRefsByCategoryName(hs4, "Unknown"))
    End Sub

    <Fact>
    Public Sub RefLists_AreCombined()
        ' These are the first list's refs that the second list also holds, in first-list order and
        ' each once: 3, 2.
        Assert.Equal({3, 2}, GetRefsInBothLists(New List(Of Integer) From {3, 1, 3, 2}, New List(Of Integer) From {2, 3}))
        ' The first list comes as it is, duplicates kept, then each ref of the second list that it
        ' lacks, once: 1, 1, 2, then 3.
        Assert.Equal({1, 1, 2, 3}, GetRefsInEitherList(New List(Of Integer) From {1, 1, 2}, New List(Of Integer) From {2, 3, 3}))
    End Sub

    <Fact>
    Public Sub GetFullnameByRef_NamesADeviceAndAFeatureWithItsParent()
        ' A device gives its own full name first and an empty second name.
        Assert.Equal({"Upstairs Den Lamp", ""}, GetFullnameByRef(hs4, 10))
        ' A feature gives its parent's full name, then its own.
        Assert.Equal({"Upstairs Den Lamp", "Upstairs Den Dimmer"}, GetFullnameByRef(hs4, 12))
        ' An unknown ref gives two empty names.
        Assert.Equal({"", ""}, GetFullnameByRef(hs4, 99))
        Switch.AssociatedDevices.Add(12)
        ' With two associated refs, no parent name is returned, only the feature's own.
        Assert.Equal({"", "Upstairs Den Switch"}, GetFullnameByRef(hs4, 11))
    End Sub

#End Region

#Region "Save and Restore"

    <Fact>
    Public Sub SaveDeviceStates_SavesEachValueThatAControlTakes()
        SetValues(100, 40)
        ' Entries are numbered from 0001 in list order, refs are padded to four digits, and the
        ' count is written after them.
        Assert.Equal("", SaveDeviceStates(hs4, "List", New List(Of Integer) From {12, 11}))
        Assert.Contains("Ref0001=0012" & vbLf & "Value0001=40" & vbLf & "Ref0002=0011" & vbLf & "Value0002=100" & vbLf & "NumberOfSavedStates=0002", IniText)
        Assert.Equal("", SaveDeviceStates(hs4, "Category", "Lights"))
        ' Each save name is its own section in tenDeviceStates.ini.
        Assert.Equal("", SaveDeviceStates(hs4, "Categories", {"Switches", "Lights"}))
        For Each SaveName As String In {"List", "Category", "Categories"}
            SetValues(0, 0)
            ' Each section brings back the Switch at 100 and the Dimmer at 40.
            Assert.Equal("", RestoreDeviceStates(hs4, SaveName))
            Assert.Equal({100.0, 40.0}, Values)
        Next
    End Sub

    <Fact>
    Public Sub SaveDeviceStates_SkipsAndReportsAValueThatNoControlTakes()
        SetValues(50, 40)
        ' No Switch control takes 50, so 11 is skipped and only 12 is saved, counted as 0001.
        Assert.Equal("Did not save all Devices, see HS4 log", SaveDeviceStates(hs4, "List", New List(Of Integer) From {11, 12}))
        Assert.Contains("Ref0001=0012" & vbLf & "Value0001=40" & vbLf & "NumberOfSavedStates=0001", IniText)
        Assert.Equal("Did not save all Devices, see HS4 log", SaveDeviceStates(hs4, "Category", "Lights"))
        Assert.Equal("Did not save all Devices, see HS4 log", SaveDeviceStates(hs4, "Categories", {"Lights"}))
        For Each SaveName As String In {"List", "Category", "Categories"}
            SetValues(0, 0)
            Assert.Equal("", RestoreDeviceStates(hs4, SaveName))
            ' The Switch was never saved, so it stays at 0.
            Assert.Equal({0.0, 40.0}, Values)
        Next
        ' An unknown category, a Nothing array and an empty array each return their own text.
        Assert.Equal("The supplied Category contained no Devices: Unknown", SaveDeviceStates(hs4, "S", "Unknown"))
        Assert.Equal("The supplied Categories is null", SaveDeviceStates(hs4, "S", CType(Nothing, String())))
        Assert.Equal("The List of Categories contained no entries", SaveDeviceStates(hs4, "S", New String() {}))
    End Sub

    <Fact>
    Public Sub RestoreDeviceStates_SendsTheSavedValuesUntilClearedOrRemoved()
        SetValues(100, 40)
        SaveDeviceStates(hs4, "A", "Lights")
        SaveDeviceStates(hs4, "B", "Lights")
        ' Restoring without Clear keeps the section, so B can be restored again.
        For i As Integer = 1 To 2
            SetValues(0, 0)
            Assert.Equal("", RestoreDeviceStates(hs4, "B"))
            Assert.Equal({100.0, 40.0}, Values)
        Next
        SetValues(0, 0)
        ' Clear restores A and then removes its section.
        Assert.Equal("", RestoreDeviceStates(hs4, "A", Clear:=True))
        Assert.Equal({100.0, 40.0}, Values)
        Assert.Equal("", RemoveDeviceStates(hs4, "B"))
        SetValues(0, 0)
        ' A cleared name, a removed name and a never-saved name each return an empty text and send
        ' nothing.
        Assert.Equal("", RestoreDeviceStates(hs4, "A"))
        Assert.Equal("", RestoreDeviceStates(hs4, "B"))
        Assert.Equal("", RestoreDeviceStates(hs4, "Never saved"))
        Assert.Equal({0.0, 0.0}, Values)
    End Sub

    <Fact>
    Public Sub RestoreDeviceStates_SkipsAGoneRefAndStopsAtABadEntryOrAFailedSend()
        ' Gone holds unknown ref 99 before 11, and Bad has a count but no entries.
        File.WriteAllLines(Path.Combine(IniFolder, "tenDeviceStates.ini"),
                           {"[Gone]", "Ref0001=0099", "Value0001=1", "Ref0002=0011", "Value0002=100", "NumberOfSavedStates=0002",
                            "[Bad]", "NumberOfSavedStates=0001"})
        ' Ref 99 is skipped and 11 still gets 100.
        Assert.Equal("", RestoreDeviceStates(hs4, "Gone"))
        Assert.Equal(100.0, Switch.Value)
        ' The missing Ref0001 and Value0001 stop the restore.
        Assert.Equal("Invalid saved entry for Bad", RestoreDeviceStates(hs4, "Bad", Clear:=True))
        SetValues(100, 40)
        SaveDeviceStates(hs4, "S", New List(Of Integer) From {11, 12})
        ' With no controls left, the host refuses any value for 12.
        Dimmer.StatusControls.Clear()
        SetValues(0, 0)
        ' 11 comes first and is restored before the send for 12 fails.
        Assert.Equal("hs4.SendControlForFeatureByValue Failed. Ref:12  Value:40", RestoreDeviceStates(hs4, "S", Clear:=True))
        Assert.Equal(100.0, Switch.Value)
        ' Clear leaves S in place when a send fails, and leaves Bad in place when an entry is bad.
        Assert.Contains("NumberOfSavedStates=0002", IniText)
        Assert.Contains("[Bad]" & vbLf & "NumberOfSavedStates=0001", IniText)
    End Sub

#End Region

End Class
