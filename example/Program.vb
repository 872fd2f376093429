' Example: a plug-in's part, on the stand-in hosts from stubs/. It puts in a few devices and features, calls
' DeviceControls, and prints what each call returns ("" is success) with the values that follow.

Module Program

    Private hs4 As StandIn.Hs4Host

    Sub Main()

        'Runs the jobs on an HS4 on/off feature and dimmer, then on an HS3 device with one feature

        Dim IniFolder As String = Directory.CreateTempSubdirectory("tenGlobalMethods").FullName
        hs4 = New StandIn.Hs4Host(IniFolder)
        hs4.Add(New HsDevice With {.Ref = 10, .Name = "Lamp", .Location = "Den", .Location2 = "Upstairs"})
        Dim Switch As New HsFeature With {.Ref = 11, .Name = "Switch", .Location = "Den", .Location2 = "Upstairs", .AssociatedDevices = New HashSet(Of Integer) From {10}}
        Switch.StatusControls.Add(New StatusControl With {.TargetValue = 0, .Label = "Off", .ControlUse = EControlUse.Off})
        Switch.StatusControls.Add(New StatusControl With {.TargetValue = 100, .Label = "On", .ControlUse = EControlUse.On})
        Dim Dimmer As New HsFeature With {.Ref = 12, .Name = "Dimmer", .Location = "Den", .Location2 = "Upstairs", .AssociatedDevices = New HashSet(Of Integer) From {10}}
        Dimmer.StatusControls.Add(New StatusControl With {.TargetValue = 0, .Label = "Off", .ControlUse = EControlUse.Off})
        Dimmer.StatusControls.Add(New StatusControl With {.TargetValue = 99, .Label = "On", .ControlUse = EControlUse.On})
        Dimmer.StatusControls.Add(New StatusControl With {.TargetRange = New ValueRange(1, 98), .Label = "Dim", .ControlUse = EControlUse.Dim})
        hs4.Add(Switch)
        hs4.Add(Dimmer)
        hs4.AddCategory("1", "Lights", 11, 12)

        Show("DeviceOn(hs4, ""Lights"")", DeviceOn(hs4, "Lights"))
        Show("DeviceOff(hs4, ""Lights"")", DeviceOff(hs4, "Lights"))
        Show("DeviceDim(hs4, 12, 50)", DeviceDim(hs4, 12, 50))
        Show("SaveDeviceStates(hs4, ""Evening"", ""Lights"")", SaveDeviceStates(hs4, "Evening", "Lights"))
        Show("ToggleDevice(hs4, 11, 0, 100)", ToggleDevice(hs4, 11, 0, 100))
        Show("ToggleDeviceOnOff(hs4, 12)", ToggleDeviceOnOff(hs4, 12))
        Show("RestoreDeviceStates(hs4, ""Evening"")", RestoreDeviceStates(hs4, "Evening"))
        Show("GetFullnameByRef(hs4, 12)", String.Join(" | ", GetFullnameByRef(hs4, 12)))
        Directory.Delete(IniFolder, True)

        Dim hs As New StandIn.Hs3Host
        hs.Add(New DeviceClass(20, "Porch", Enums.eRelationship.Parent_Root, "Front", "Outside", {21}), 0)
        hs.Add(New DeviceClass(21, "Light", Enums.eRelationship.Child, "Front", "Outside", {20}), 0,
               New CAPIControl With {.ControlValue = 0, .Label = "Off", .ControlUse = ePairControlUse._Off},
               New CAPIControl With {.ControlValue = 100, .Label = "On", .ControlUse = ePairControlUse._On})
        Console.WriteLine("HS3 DeviceOn(hs, 21): """ & DeviceOn(hs, 21) & """, status " & hs.CAPIGetStatus(21).Status)
        Console.WriteLine("HS3 ToggleDeviceOnOff(hs, 21): """ & ToggleDeviceOnOff(hs, 21) & """, status " & hs.CAPIGetStatus(21).Status)
        Console.WriteLine("HS3 GetFeatureRefByFullname(hs, ""Porch"", ""Outside Front Light""): " & GetFeatureRefByFullname(hs, "Porch", "Outside Front Light"))

    End Sub

    Private Sub Show(CallText As String, Result As String)

        'Prints the call, what it returned, and the values of the two HS4 features after it

        Console.WriteLine("HS4 " & CallText & ": """ & Result & """, Switch " & hs4.GetPropertyByRef(11, EProperty.Value).ToString &
                          ", Dimmer " & hs4.GetPropertyByRef(12, EProperty.Value).ToString)

    End Sub

End Module
