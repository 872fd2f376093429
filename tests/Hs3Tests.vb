' Tests of DeviceControls through the HS3 API, called as a plug-in calls it, on the stand-in HS3 host with the
' devices that each test puts in.

Public Class Hs3Tests

    ''' <summary>
    ''' xUnit builds the class anew for each test, so every test starts from the devices the
    ''' constructor puts in, with all values at 0.
    ''' </summary>
    Private ReadOnly hs As New StandIn.Hs3Host

    ''' <summary>
    ''' Add sets each control's Ref to its device and CCIndex to its place in the list, so device
    ''' 22's controls sit at 0 On (100), 1 Low (50) and 2 Off (0), the places the toggle test
    ''' reaches by index.
    ''' </summary>
    Public Sub New()

        'Parent "Porch" (20) with the features "Outside Front Light" (21) and "Fan" (22), and the standalone "Doorbell" (30)

        hs.Add(New DeviceClass(20, "Porch", Enums.eRelationship.Parent_Root, "Front", "Outside", {21, 22}), 0)
        ' Location2, Location and Name give the full name Outside Front Light that
        ' GetFeatureRefByFullname matches.
        hs.Add(New DeviceClass(21, "Light", Enums.eRelationship.Child, "Front", "Outside", {20}), 0,
               NewControl(0, "Off", ePairControlUse._Off), NewControl(100, "On", ePairControlUse._On))
        ' With empty locations, the Fan's full name is just Fan.
        hs.Add(New DeviceClass(22, "Fan", Enums.eRelationship.Child, "", "", {20}), 0,
               NewControl(100, "On", ePairControlUse._On), NewControl(50, "Low"), NewControl(0, "Off", ePairControlUse._Off))
        ' The Doorbell has no controls, so On, Off and toggle calls on ref 30 find none and fail.
        hs.Add(New DeviceClass(30, "Doorbell", Enums.eRelationship.Standalone), 0)

    End Sub

    ''' <summary>
    ''' Ref and CCIndex are left for hs.Add to fill in.
    ''' </summary>
    Private Shared Function NewControl(Value As Double, Label As String, Optional Use As ePairControlUse = ePairControlUse.Not_Specified) As CAPIControl

        'A control for one value

        Return New CAPIControl With {.ControlValue = Value, .Label = Label, .ControlUse = Use}

    End Function

    ''' <summary>
    ''' CAPIGetStatus returns Nothing for a ref the host does not hold, so this helper is only for
    ''' held refs.
    ''' </summary>
    Private Function Value(DevRef As Integer) As Double

        'The device's current value

        Return hs.CAPIGetStatus(DevRef).Value

    End Function

    <Fact>
    Public Sub DeviceOnAndOff_SwitchDevicesAndAListStopsAtItsFirstFailure()
        Assert.Equal("", DeviceOn(hs, 21))
        Assert.Equal("On", hs.CAPIGetStatus(21).Status)
        Assert.Equal("", DeviceOff(hs, 21))
        Assert.Equal("Off", hs.CAPIGetStatus(21).Status)
        ' Ref 30 has no control with the On or Off use, so each call returns its failure text.
        Assert.Equal("ControlUse_ON failed for DevRef 30", DeviceOn(hs, 30))
        Assert.Equal("ControlUse_OFF failed for DevRef 30", DeviceOff(hs, 30))
        ' The list stops at its first failure: 21 goes on, 99 fails, and 22 is never reached, as
        ' the values below show.
        Assert.Equal("ControlUse_ON failed for DevRef 99", DeviceOn(hs, New List(Of Integer) From {21, 99, 22}))
        Assert.Equal({100.0, 0.0}, {Value(21), Value(22)})
        Assert.Equal("", DeviceOn(hs, New List(Of Integer) From {22}))
        ' 22 was turned on just before; the Off list fails at 30 after 21, so 22 stays at 100.
        Assert.Equal("ControlUse_OFF failed for DevRef 30", DeviceOff(hs, New List(Of Integer) From {21, 30, 22}))
        Assert.Equal({0.0, 100.0}, {Value(21), Value(22)})
        Assert.Equal("", DeviceOff(hs, New List(Of Integer) From {22}))
        Assert.Equal(0.0, Value(22))
    End Sub

    <Fact>
    Public Sub ToggleDevice_SwitchesBetweenTwoValues()
        Assert.Equal("", ToggleDevice(hs, 22, 0, 100))
        Assert.Equal(100.0, Value(22))
        Assert.Equal("", ToggleDevice(hs, 22, 0, 100))
        Assert.Equal(0.0, Value(22))
        ' Runs Low, at index 1, leaving 22 at 50, which matches neither toggle value.
        hs.CAPIControlHandler(hs.CAPIGetControl(22)(1))
        ' From 50, matching neither 100 nor 0, the toggle sends Value1.
        Assert.Equal("", ToggleDevice(hs, 22, 100, 0))
        Assert.Equal(100.0, Value(22))
        ' No control of 22 has 75, so the value is refused before anything is sent.
        Assert.Equal("Invalid Value1 parameter = 75", ToggleDevice(hs, 22, 75, 0))
        Assert.Equal("Invalid Value2 parameter = 75", ToggleDevice(hs, 22, 0, 75))
        ' A control that points at a ref the host does not hold is refused, and the value stays
        hs.CAPIGetControl(22)(2).Ref = 99
        ' The value is 100, which is Value1, so the toggle goes for 0, whose control now carries
        ' Ref 99.
        Assert.Equal("CAPIControlHandler failed for DevRef 22", ToggleDevice(hs, 22, 100, 0))
        Assert.Equal(100.0, Value(22))
    End Sub

    <Fact>
    Public Sub ToggleDeviceOnOff_TurnsAnOffDeviceOnAndAnyOtherOff()
        Assert.Equal("", ToggleDeviceOnOff(hs, 21))
        Assert.Equal(100.0, Value(21))
        Assert.Equal("", ToggleDeviceOnOff(hs, 21))
        Assert.Equal(0.0, Value(21))
        ' Ref 30 at 0 has no control to read as off, so the toggle goes for DeviceOff, which
        ' fails.
        Assert.Equal("ten.DeviceOff failed for DevRef 30", ToggleDeviceOnOff(hs, 30))
        ' For unknown ref 99 the call returns the exception's text instead of throwing.
        Assert.StartsWith("Exception in ten.ToggleDeviceOnOff: ", ToggleDeviceOnOff(hs, 99))
    End Sub

    <Fact>
    Public Sub GetFeatureRefByFullname_FindsAFeatureByItsDevicesNameAndItsOwn()
        ' Case and outer spaces are ignored, and the name is matched against the feature's full
        ' name with its locations.
        Assert.Equal(21, GetFeatureRefByFullname(hs, "Porch", " outside front LIGHT "))
        ' Light alone is not the full name, so nothing matches and 0 is returned.
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Porch", "Light"))
        ' FeatureNameOnly compares only the feature's Name.
        Assert.Equal(21, GetFeatureRefByFullname(hs, "porch", "Light", FeatureNameOnly:=True))
        Assert.Equal(22, GetFeatureRefByFullname(hs, "Porch", "Fan"))
        ' An empty feature name returns the device's own ref.
        Assert.Equal(20, GetFeatureRefByFullname(hs, "Porch", ""))
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Porch", "Heater"))
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Garage", "Light"))
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Doorbell", "Light"))
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Light", "Fan"))
        ' Hall lists ref 30, a standalone device rather than a child, and Attic lists no refs, so
        ' both lookups return 0.
        hs.Add(New DeviceClass(40, "Hall", Enums.eRelationship.Parent_Root, AssociatedDevices:={30}), 0)
        hs.Add(New DeviceClass(41, "Attic", Enums.eRelationship.Parent_Root), 0)
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Hall", "Doorbell", FeatureNameOnly:=True))
        Assert.Equal(0, GetFeatureRefByFullname(hs, "Attic", "Light"))
    End Sub

End Class
