Imports HomeSeerAPI
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' The control, save and restore methods return "" on success and error text on failure. Lookups
''' return a ref, a list or a Boolean instead.
''' </summary>
Public Module DeviceControls

    'Support devices, getting refs, implementing devices, and lots more.

    Friend Const DebugON As Boolean = False

#Region "Increased Abstraction Commands"

#Region "DeviceOn"

    ''' <summary>
    ''' HS3 API: the first control with the On use is fetched and run. Any response other than
    ''' All_Success counts as failure.
    ''' </summary>
    Public Function DeviceOn(hs As IHSApplication,
                             DevRef As Integer) As String

        'Turns a device completely on

        Dim Result As CAPI.CAPIControlResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._On))
        If Result = CAPI.CAPIControlResponse.All_Success Then
            Return ""
        Else
            Return "ControlUse_ON failed for DevRef " & DevRef.ToString
        End If

    End Function

    Public Function DeviceOn(hs As IHSApplication,
                             DevRefs As List(Of Integer)) As String

        'Turns a collection of devices completely on

        For Each DevRef As Integer In DevRefs
            Dim Result As CAPI.CAPIControlResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._On))
            ' Unlike the hs4 overloads, this stops at the first failure, and refs after it are
            ' left untouched.
            If Result <> CAPI.CAPIControlResponse.All_Success Then
                Return "ControlUse_ON failed for DevRef " & DevRef.ToString
            End If
        Next
        Return ""

    End Function

    Public Function DeviceOn(hs4 As HomeSeer.PluginSdk.IHsController,
                             FeatureRef As Integer,
                             Optional CheckFirst As Boolean = False,
                             Optional UseControlLabel As Boolean = True) As String

        'Turns a device completely on
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already On
        ' If UseControlLabel is True, then a search is made for an ON control if no "primary ON" control can be found

        If IsNothing(hs4) Then Return "Invalid hs4 Object"

        Trace(hs4, "DeviceOn with single Ref entered")
        Trace(hs4, "CheckFirst: " & CheckFirst.ToString)

        'If CheckFirst is requested, return if device is not Off
        If CheckFirst And (Not IsOff(hs4, FeatureRef)) Then Return ""

        ' With CheckFirst True, execution only gets here when IsOff returned True. IsOff returns
        ' False for an unknown ref, so with CheckFirst such a ref returns "" above and nothing is
        ' sent.
        Trace(hs4, "Getting Control for ON")

        ' UseControlLabel is passed as TryControlLabel. By default, a feature without an On-use
        ' control therefore falls back to a whole-word ON label search.
        Dim TargetControl As Devices.Controls.StatusControl = GetControl(hs4, FeatureRef, True, UseControlLabel)
        If IsNothing(TargetControl) Then
            hs4.WriteLog(Logging.ELogType.Error, "Could Not Find an ON Control for DevRef " & FeatureRef.ToString, "tenGlobalMethods.DeviceOn")
            Return "Could Not Find an ON Control for FeatureRef " & FeatureRef.ToString
        End If

        Trace(hs4, "Found the ON control, ready to issue SendControlForFeatureByValue for Value: " & TargetControl.TargetValue.ToString)

        ' The control is used only for its TargetValue; the command goes out by value.
        If Not hs4.SendControlForFeatureByValue(FeatureRef, TargetControl.TargetValue) Then
            hs4.WriteLog(Logging.ELogType.Error, "SendControlForFeatureByValue failed for FeatureRef " & FeatureRef.ToString, "tenGlobalMethods.DeviceOn")
            Return "SendControlForFeatureByValue failed for FeatureRef " & FeatureRef.ToString
        Else
            Trace(hs4, "Looks like all was processed successfully")
            Return ""
        End If

    End Function

    Public Function DeviceOn(hs4 As HomeSeer.PluginSdk.IHsController,
                             FeatureRefs As List(Of Integer),
                             Optional CheckFirst As Boolean = False,
                             Optional UseControlLabel As Boolean = True) As String

        'Turns a collection of devices completely on
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already On
        ' If UseControlLabel is True, then a search is made for an ON control if no "primary ON" control can be found

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim Result As String
        Dim AllOK As Boolean = True
        For Each FeatureRef As Integer In FeatureRefs
            ' Every ref is attempted even after a failure. The single-ref overload logs the detail
            ' of each failure, and only a generic message is returned here.
            Result = DeviceOn(hs4, FeatureRef, CheckFirst, UseControlLabel)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next
        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one FeatureRef in the list of FeatureRefs failed", "tenGlobalMethods.DeviceOn")
            Return "At least one FeatureRef in the list of FeatureRefs failed"
        Else
            Return ""
        End If

    End Function

    Public Function DeviceOn(hs4 As HomeSeer.PluginSdk.IHsController,
                             Category As String,
                             Optional CheckFirst As Boolean = False,
                             Optional UseControlLabel As Boolean = True) As String

        'Turns a device completely on
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already On
        ' If UseControlLabel is True, then a search is made for an ON control if no "primary ON" control can be found

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim Result As String
        Dim AllOK As Boolean = True
        Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, Category)
        ' Refs are used as GetRefsByCategoryName returns them, with no removal of duplicates, and
        ' an unknown category returns "".
        For Each FeatureRef As Integer In RefsInCat
            Result = DeviceOn(hs4, FeatureRef, CheckFirst, UseControlLabel)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next

        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one Ref in the Category " & Category & " failed", "tenGlobalMethods.DeviceOn")
            Return "At least one Ref in the Category " & Category & " failed"
        Else
            Return ""
        End If


    End Function

    Public Function DeviceOn(hs4 As HomeSeer.PluginSdk.IHsController,
                             Categories As String(),
                             Optional CheckFirst As Boolean = False,
                             Optional UseControlLabel As Boolean = True) As String

        'Turns a device completely on
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already On
        ' If UseControlLabel is True, then a search is made for an ON control if no "primary ON" control can be found

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim FeatureRefs As New List(Of Integer)
        For Each CategoryName As String In Categories
            Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, CategoryName)
            For Each Ref As Integer In RefsInCat
                ' A ref in more than one category is switched on once, in the order of the first
                ' category that holds it.
                If FeatureRefs.Contains(Ref) Then Continue For
                FeatureRefs.Add(Ref)
            Next
        Next
        ' When no category has any refs, nothing is sent and "" is returned. An unknown category
        ' name is only reported in the log by GetRefsByCategoryName.
        If FeatureRefs.Count > 0 Then
            Dim Result As String = DeviceOn(hs4, FeatureRefs, CheckFirst, UseControlLabel)
            If Result <> "" Then
                hs4.WriteLog(Logging.ELogType.Error, "DeviceOn for List of Refs Failed with: " & Result, "tenGlobalMethods.DeviceOn")
                Return "DeviceOn for List of Refs Failed with: " & Result
            End If
        End If
        Return ""

    End Function

#End Region

#Region "DeviceOff"

    ''' <summary>
    ''' HS3 API: the first control with the Off use is fetched and run. Any response other than
    ''' All_Success counts as failure.
    ''' </summary>
    Public Function DeviceOff(hs As IHSApplication,
                              DevRef As Integer) As String

        'Turns a device completely off

        Dim Result As CAPI.CAPIControlResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._Off))
        If Result = CAPI.CAPIControlResponse.All_Success Then
            Return ""
        Else
            Return "ControlUse_OFF failed for DevRef " & DevRef.ToString
        End If

    End Function

    Public Function DeviceOff(hs As IHSApplication,
                              DevRefs As List(Of Integer)) As String

        'Turns a collection of devices completely off

        For Each DevRef As Integer In DevRefs
            Dim Result As CAPI.CAPIControlResponse = hs.CAPIControlHandler(hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._Off))
            ' Unlike the hs4 overloads, this stops at the first failure, and refs after it are
            ' left untouched.
            If Result <> CAPI.CAPIControlResponse.All_Success Then
                Return "ControlUse_OFF failed for DevRef " & DevRef.ToString
            End If
        Next
        Return ""

    End Function

    Public Function DeviceOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              FeatureRef As Integer,
                              Optional CheckFirst As Boolean = False,
                              Optional UseControlLabel As Boolean = True) As String

        'Turns a device completely off
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already Off
        ' If UseControlLabel is True, then a search is made for an OFF control if no "primary OFF" control can be found

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        'If CheckFirst is requested, return if device is already Off
        If CheckFirst And IsOff(hs4, FeatureRef) Then Return ""

        'Get the OFF StatusControl
        Dim TargetControl As Devices.Controls.StatusControl = GetControl(hs4, FeatureRef, False, UseControlLabel)
        ' With CheckFirst, an unknown ref makes IsOff return False. Unlike DeviceOn, execution
        ' then continues, and the lookup fails with this message.
        If IsNothing(TargetControl) Then
            hs4.WriteLog(Logging.ELogType.Error, "Could Not Find an OFF Control for DevRef " & FeatureRef.ToString, "tenGlobalMethods.DeviceOff")
            Return "Could Not Find an OFF Control for FeatureRef " & FeatureRef.ToString
        End If

        If Not hs4.SendControlForFeatureByValue(FeatureRef, TargetControl.TargetValue) Then
            hs4.WriteLog(Logging.ELogType.Error, "SendControlForFeatureByValue failed for DevRef " & FeatureRef.ToString, "tenGlobalMethods.DeviceOff")
            Return "SendControlForFeatureByValue failed for DevRef " & FeatureRef.ToString
        End If

        Return ""

    End Function

    Public Function DeviceOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              FeatureRefs As List(Of Integer),
                              Optional CheckFirst As Boolean = False,
                              Optional UseControlLabel As Boolean = True) As String

        'Turns a collection of devices completely off
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already Off
        ' If UseControlLabel is True, then a search is made for an OFF control if no "primary OFF" control can be found

        Dim Result As String
        Dim AllOK As Boolean = True
        For Each FeatureRef As Integer In FeatureRefs
            ' Every ref is attempted even after a failure, and only a generic message is returned.
            Result = DeviceOff(hs4, FeatureRef, CheckFirst, UseControlLabel)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next
        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one Ref in the list of FeatureRefs failed", "tenGlobalMethods.DeviceOff")
            Return "At least one Ref in the list of FeatureRefs failed"
        Else
            Return ""
        End If

    End Function

    Public Function DeviceOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              Category As String,
                              Optional CheckFirst As Boolean = False,
                              Optional UseControlLabel As Boolean = True) As String

        'Turns a collection of devices completely off
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already Off
        ' If UseControlLabel is True, then a search is made for an OFF control if no "primary OFF" control can be found

        Dim Result As String
        Dim AllOK As Boolean = True
        Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, Category)
        For Each FeatureRef As Integer In RefsInCat
            Result = DeviceOff(hs4, FeatureRef, CheckFirst, UseControlLabel)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next
        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one Ref in the Category " & Category & " failed", "tenGlobalMethods.DeviceOff")
            Return "At least one Ref in the Category " & Category & " failed"
        Else
            Return ""
        End If

    End Function

    Public Function DeviceOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              Categories As String(),
                              Optional CheckFirst As Boolean = False,
                              Optional UseControlLabel As Boolean = True) As String

        'Turns a devices off in a collection of Categories
        ' If CheckFirst is True, then the device's current value is checked first, and no action is taken if it is already Off
        ' If UseControlLabel is True, then a search is made for an OFF control if no "primary OFF" control can be found

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim FeatureRefs As New List(Of Integer)
        For Each CategoryName As String In Categories
            Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, CategoryName)
            For Each Ref As Integer In RefsInCat
                ' A ref in more than one category is switched off once, in the order of the first
                ' category that holds it.
                If FeatureRefs.Contains(Ref) Then Continue For
                FeatureRefs.Add(Ref)
            Next
        Next
        If FeatureRefs.Count > 0 Then
            Dim Result As String = DeviceOff(hs4, FeatureRefs, CheckFirst, UseControlLabel)
            If Result <> "" Then
                hs4.WriteLog(Logging.ELogType.Error, "DeviceOff for List of Refs Failed with: " & Result, "tenGlobalMethods.DeviceOff")
                Return "DeviceOff for List of Refs Failed with: " & Result
            End If
        End If
        Return ""

    End Function

#End Region

#Region "DeviceDim"

    Public Function DeviceDim(hs4 As HomeSeer.PluginSdk.IHsController,
                              FeatureRef As Integer,
                              Percent As Double) As String

        'Sets a single feature to the specified percentage of the full Dim range
        ' Percent is a value from 0.0 to 100.0
        ' The Dim range is: From DIM Target MIN to Dim Target MAX

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        ' Both 0.0 and 100.0 are accepted: 0 sends the range Min and 100 sends the range Max.
        If Percent < 0.0 Or Percent > 100.0 Then
            hs4.WriteLog(Logging.ELogType.Error, "Percent not between 0.0 and 100.0. Percent: " & Percent.ToString, "tenGlobalMethods.DeviceDim")
            Return "Percent not between 0.0 and 100.0. Percent: " & Percent.ToString
        End If

        Dim TargetControl As Devices.Controls.StatusControl = GetDimControl(hs4, FeatureRef)
        If IsNothing(TargetControl) Then
            hs4.WriteLog(Logging.ELogType.Error, "Could Not Find a DIM Control for DevRef " & FeatureRef.ToString, "tenGlobalMethods.DeviceDim")
            Return "Could Not Find a  DIM Control for FeatureRef " & FeatureRef.ToString
        End If

        'Calculate target dim Value
        Dim MinDim As Double = TargetControl.TargetRange.Min
        Dim MaxDim As Double = TargetControl.TargetRange.Max
        ' Percent maps linearly onto the control's range, and Math.Round uses banker's rounding on
        ' a .5. Example: Min 1, Max 100 and Percent 50 give 50.5, which rounds to 50, not 51. Min
        ' 0, Max 99 and Percent 50 give 49.5, which also rounds to 50.
        Dim DimValue As Double = Math.Round((MaxDim - MinDim) * (Percent / 100) + MinDim)
        Console.WriteLine("DimValue " & DimValue.ToString)

        If Not hs4.SendControlForFeatureByValue(FeatureRef, DimValue) Then
            hs4.WriteLog(Logging.ELogType.Error, "SendControlForFeatureByValue failed for DevRef " & FeatureRef.ToString & ". TargetValue: " & DimValue.ToString, "tenGlobalMethods.DeviceDim")
            Return "SendControlForFeatureByValue failed for DevRef " & FeatureRef.ToString
        End If

        Return ""

    End Function

    Public Function DeviceDim(hs4 As HomeSeer.PluginSdk.IHsController,
                              FeatureRefs As List(Of Integer),
                              Percent As Double) As String

        'Dims a collection of Features  to a certain Percent of the range of DIM Control between MIN and MAX.

        Dim Result As String
        Dim AllOK As Boolean = True
        For Each FeatureRef As Integer In FeatureRefs
            ' Every ref is attempted even after a failure. Each failure is logged by the
            ' single-ref overload.
            Result = DeviceDim(hs4, FeatureRef, Percent)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next
        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one Ref in the list of FeatureRefs failed", "tenGlobalMethods.DeviceDim")
            Return "At least one Ref in the list of FeatureRefs failed"
        Else
            Return ""
        End If

    End Function

    Public Function DeviceDim(hs4 As HomeSeer.PluginSdk.IHsController,
                              Category As String,
                              Percent As Double) As String

        'Dims Devices with Features in a Category, to a certain percent of the range of DIM Control between MIN and MAX.

        Dim Result As String
        Dim AllOK As Boolean = True
        Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, Category)
        For Each FeatureRef As Integer In RefsInCat
            Result = DeviceDim(hs4, FeatureRef, Percent)
            If Result.Length > 0 Then
                AllOK = False
            End If
        Next
        If Not AllOK Then
            hs4.WriteLog(Logging.ELogType.Error, "At least one Ref in the Category " & Category & " failed", "tenGlobalMethods.DeviceDim")
            Return "At least one Ref in the Category " & Category & " failed"
        Else
            Return ""
        End If

    End Function

    Public Function DeviceDim(hs4 As HomeSeer.PluginSdk.IHsController,
                              Categories As String(),
                              Percent As Double) As String

        'Dims Devices with Features in a collection of Categories, to a certain Percent of the range of DIM Control between MIN and MAX.

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim FeatureRefs As New List(Of Integer)
        For Each CategoryName As String In Categories
            Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, CategoryName)
            For Each Ref As Integer In RefsInCat
                ' A ref in more than one category is dimmed once, in the order of the first
                ' category that holds it.
                If FeatureRefs.Contains(Ref) Then Continue For
                FeatureRefs.Add(Ref)
            Next
        Next
        If FeatureRefs.Count > 0 Then
            Dim Result As String = DeviceDim(hs4, FeatureRefs, Percent)
            If Result <> "" Then
                hs4.WriteLog(Logging.ELogType.Error, "DeviceDim for List of Refs Failed with: " & Result, "tenGlobalMethods.DeviceDim")
                Return "DeviceDim for List of Refs Failed with: " & Result
            End If
        End If
        Return ""

    End Function

#End Region

#End Region

#Region "Toggle a Device from one value to the other"

    Public Function ToggleDevice(hs As IHSApplication, DevRef As Integer, Value1 As Double, Value2 As Double) As String

        'Turns the device from one value to the other. Device must be a Value Device.

        If hs Is Nothing Then Return "hs parameter is invalid"

        Dim CurrentValue As Double = hs.CAPIGetStatus(DevRef).Value
        Dim AllControls() As CAPI.CAPIControl = hs.CAPIGetControl(DevRef)
        Dim Index1 As Integer = -1
        Dim Index2 As Integer = -1

        'Find Indexes for Correct controls
        For Each thisControl As CAPI.CAPIControl In AllControls
            ' Each value must be the ControlValue of some control. If several controls match, the
            ' CCIndex of the last one is kept.
            If thisControl.ControlValue = Value1 Then Index1 = thisControl.CCIndex
            If thisControl.ControlValue = Value2 Then Index2 = thisControl.CCIndex
        Next
        If Index1 < 0 Then
            Return "Invalid Value1 parameter = " & Value1.ToString
        End If
        If Index2 < 0 Then
            Return "Invalid Value2 parameter = " & Value2.ToString
        End If

        'Determine which Control to select
        Dim Response As CAPI.CAPIControlResponse
        ' A current value that matches neither goes to the control for Value1.
        Select Case CurrentValue
            Case Value1
                Response = hs.CAPIControlHandler(AllControls(Index2))
            Case Value2
                Response = hs.CAPIControlHandler(AllControls(Index1))
            Case Else
                Response = hs.CAPIControlHandler(AllControls(Index1))
        End Select
        If Response <> CAPI.CAPIControlResponse.All_Success Then Return "CAPIControlHandler failed for DevRef " & DevRef.ToString
        Return ""

    End Function

    Public Function ToggleDevice(hs4 As HomeSeer.PluginSdk.IHsController,
                                 DevRef As Integer,
                                 Value1 As Double,
                                 Value2 As Double) As String

        'Turns the device from one value to the other. Device must be a Value Device.

        If hs4 Is Nothing Then Return "hs4 parameter is invalid"

        Dim CurrentValue As Double = CDbl(hs4.GetPropertyByRef(DevRef, EProperty.Value))
        Dim AllControls As List(Of Devices.Controls.StatusControl) = hs4.GetStatusControlsByRef(DevRef)
        Dim Control1 As Devices.Controls.StatusControl = Nothing
        Dim Control2 As Devices.Controls.StatusControl = Nothing

        'Find Controls for Correct controls
        For Each thisControl As Devices.Controls.StatusControl In AllControls
            If thisControl.TargetValue = Value1 Then Control1 = thisControl
            If thisControl.TargetValue = Value2 Then Control2 = thisControl
        Next
        If IsNothing(Control1) Then
            Return "Invalid Value1 parameter = " & Value1.ToString
        End If
        If IsNothing(Control2) Then
            Return "Invalid Value2 parameter = " & Value2.ToString
        End If

        'Determine which Control to select
        ' A current value that matches neither goes to Value1. Example: Value1 0, Value2 100 and a
        ' current value of 40 send 0. If Value1 equals Value2, the first case matches and that
        ' same value is sent again.
        Select Case CurrentValue
            Case Value1
                If Not hs4.SendControlForFeatureByValue(DevRef, Value2) Then
                    Return "SendControlForFeatureByValue failed for Value " & Value2.ToString
                End If
            Case Value2
                If Not hs4.SendControlForFeatureByValue(DevRef, Value1) Then
                    Return "SendControlForFeatureByValue failed for Value " & Value1.ToString
                End If
            Case Else
                If Not hs4.SendControlForFeatureByValue(DevRef, Value1) Then
                    Return "SendControlForFeatureByValue failed for Value " & Value1.ToString
                End If
        End Select
        Return ""

    End Function

#End Region

#Region "Toggle a Device on or off"

    Public Function ToggleDeviceOnOff(hs As IHSApplication, DevRef As Integer) As String

        'Toggles a device on/off completely

        Try

            Dim Status As String = hs.CAPIGetStatus(DevRef).Status
            Dim Result As String
            ' Any status text containing OFF, in any case, counts as off and is turned on. All
            ' other text, including an empty status, is treated as on and turned off.
            If Status.ToUpper.Contains("OFF") Then
                Result = DeviceControls.DeviceOn(hs, DevRef)
                If Result.Length > 0 Then Return "ten.DeviceOn failed for DevRef " & DevRef.ToString
                Return ""
            End If

            'Must be on
            Result = DeviceControls.DeviceOff(hs, DevRef)
            If Result.Length > 0 Then Return "ten.DeviceOff failed for DevRef " & DevRef.ToString
            Return ""

        Catch ex As Exception
            ' Any exception, including one from DeviceOn or DeviceOff, is returned as text rather
            ' than thrown.
            Return "Exception in ten.ToggleDeviceOnOff: " & ex.Message
        End Try

    End Function

    Public Function ToggleDeviceOnOff(hs4 As HomeSeer.PluginSdk.IHsController,
                                      DevRef As Integer) As String

        'Toggles a device on/off completely
        ' Uses GetControl method to find the Control that turns the device on

        Try

            Dim Status As String = hs4.GetPropertyByRef(DevRef, EProperty.DisplayedStatus).ToString
            Dim Result As String
            ' Any displayed status containing OFF, in any case, counts as off and is turned on.
            ' All other text, including an empty status, is treated as on and turned off.
            If Status.ToUpper.Contains("OFF") Then
                ' DeviceOn runs here with CheckFirst False and UseControlLabel True, and its
                ' detailed message is replaced by a generic one.
                Result = DeviceControls.DeviceOn(hs4, DevRef)
                If Result.Length > 0 Then Return "ten.DeviceOn failed for DevRef " & DevRef.ToString
                Return ""
            End If

            'Must be on
            Result = DeviceControls.DeviceOff(hs4, DevRef)
            If Result.Length > 0 Then Return "ten.DeviceOff failed for DevRef " & DevRef.ToString
            Return ""

        Catch ex As Exception
            Return "Exception in ten.ToggleDeviceOnOff: " & ex.Message
        End Try

    End Function

#End Region

#Region "Devices , Features and Categories"

#Region "Get Ref by Name"

    Public Function GetFeatureRefByFullname(hs As IHSApplication,
                                            DeviceName As String,
                                            FeatureName As String,
                                            Optional FeatureNameOnly As Boolean = False) As Integer

        'This methods returns the Ref of a feature, given its full name and the name of its parent
        ' It returns "0" if it fails to find the Feature 
        If hs Is Nothing Then Return 0

        ' A ref below 1 means no device has that name. The value 0 is this method's failure result
        ' throughout.
        Dim DevRefParent As Integer = hs.GetDeviceRefByName(DeviceName)
        If DevRefParent < 1 Then
            hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> Could not find Device with DeviceName=" & DeviceName, "#FF0000")
            Return 0
        End If

        ' An empty FeatureName returns the device's own ref without checking what kind of device
        ' it is.
        If FeatureName.Length < 1 Then Return DevRefParent

        Dim d As DeviceClass = CType(hs.GetDeviceByRef(DevRefParent), DeviceClass)
        If (d Is Nothing) Then
            hs.WriteLogEx("tenGlobalMethods", "Could not retrieve Device Ojbect for DevRef=" & DevRefParent.ToString & " DeviceName=" & DeviceName, "#FF0000")
            Return 0
        End If

        ' Parent_Root, Standalone and Child are handled as Parent, Root and Feature as labeled. Any
        ' other relationship falls through to the log and a result of 0 below.
        Select Case d.Relationship(hs)
            Case Enums.eRelationship.Parent_Root  'A Parent Device
                'From the Device get the Device Ref of the device we need
                Dim AssociatedDevices() As Integer = d.AssociatedDevices(hs)
                If AssociatedDevices.Count = 0 Then
                    If FeatureName.Length > 0 Then
                        hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> A FeatureName was specified, but DeviceName has no Features, DeviceName=" & DeviceName, "#FF0000")
                        hs.WriteLogEx("tenGlobalMethods", "     FeatureName=" & FeatureName, "#FF0000")
                        Return 0
                    End If
                    Return DevRefParent
                End If
                Dim i, j As Integer
                Dim FullFeatureName As String
                Try
                    For i = 0 To AssociatedDevices.Count - 1
                        j = AssociatedDevices(i)
                        d = hs.GetDeviceByRef(j)
                        If FeatureNameOnly Then
                            FullFeatureName = d.Name(hs).Trim
                        Else
                            ' Parts are trimmed one by one and joined with a single space, so an
                            ' empty part leaves a double space. Example: Location2 "Upstairs",
                            ' Location "" and Name "Lamp" give "Upstairs  Lamp". FeatureName must
                            ' match that, ignoring case and outer spaces.
                            FullFeatureName = (d.Location2(hs).Trim & " " & d.Location(hs).Trim & " " & d.Name(hs).Trim).Trim
                        End If
                        If FullFeatureName.ToUpper = FeatureName.ToUpper.Trim Then
                            ' The first name match decides. A match that is not a child returns 0
                            ' at once, and later features are not checked.
                            If (d.Relationship(hs) = Enums.eRelationship.Child) Then
                                Return d.Ref(hs)
                            Else
                                hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> Feature " & FeatureName & " marked as " & d.Relationship(hs).ToString, "#FF0000")
                                Return 0
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' An exception ends the scan and is then reported as not found.
                    hs.WriteLogEx("tenGlobalMethods", "Exception iterating AssociatedDevices", "#FF0000")
                    hs.WriteLogEx("tenGlobalMethods", "    AssociatedDevices.Count = " & AssociatedDevices.Count.ToString & "  j=" & j.ToString & "  i=" & i.ToString, "#FF0000")
                End Try
                hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> Feature " & FeatureName & " was not found for Device " & DeviceName, "#FF0000")
                Return 0

            Case Enums.eRelationship.Standalone ' A Root Device
                If FeatureName.Length > 0 Then
                    hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> A FeatureName was specified, but DeviceName is a Root Device, DeviceName=" & DeviceName, "#FF0000")
                    Return 0
                End If
                Return DevRefParent

            Case Enums.eRelationship.Child ' A Feature
                hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> DeviceName appears to be a Feature: " & DeviceName, "#FF0000")
                Return 0
        End Select

        'Unknown relationship
        hs.WriteLogEx("tenGlobalMethods", "GetFeatureRefByFullname>> DeviceName is not clearly a parent device: " & DeviceName, "#FF0000")
        hs.WriteLogEx("tenGlobalMethods", "    Relationship Code: " & d.Relationship(hs).ToString, "#FF0000")
        Return 0

    End Function

#End Region

#Region "Categories"

    Public Function GetCategoriesByRef(hs4 As HomeSeer.PluginSdk.IHsController,
                                       Devref As Integer) As List(Of String)

        'Get All Categories assigned to a specific Device

        Dim Categories As New List(Of String)
        Dim ReturnList As New List(Of String)
        ' A null hs4 returns Nothing, while every failure below returns an empty list.
        If hs4 Is Nothing Then Return Nothing

        Dim AllCategories As Dictionary(Of String, String)
        Try
            AllCategories = hs4.GetAllCategories
        Catch ex As Exception
            hs4.WriteLog(Logging.ELogType.Error, "GetAllCategories exception: " & ex.Message, "GetCategoriesByRef")
            Return ReturnList
        End Try
        If AllCategories.Count < 1 Then
            hs4.WriteLog(Logging.ELogType.Error, "No HS4 Categories Found", "GetCategoriesByRef")
            Return ReturnList
        End If

        For Each kvp As KeyValuePair(Of String, String) In AllCategories
            Dim RefsList As List(Of Integer)
            Try
                RefsList = hs4.GetRefsByCategoryId(kvp.Key)
            Catch ex As Exception
                hs4.WriteLog(Logging.ELogType.Error, "GetRefsByCategory (for Category " & kvp.Value & ") exception" & ex.Message, "GetCategoriesByRef")
                ' An error for any one category discards all names found so far and returns an
                ' empty list.
                Return ReturnList
            End Try
            For Each Ref As Integer In RefsList
                ' A category name is added at most once, and the scan of its refs stops at the
                ' first match.
                If hs4.DoesRefExist(Ref) Then
                    If Ref = Devref Then
                        If Categories.Contains(kvp.Value) Then
                            Exit For
                        Else
                            Categories.Add(kvp.Value)
                            Exit For
                        End If
                    End If
                End If
            Next
        Next

        Return Categories

    End Function

    Public Function GetRefsByCategoryName(hs4 As HomeSeer.PluginSdk.IHsController,
                                          CatName As String) As List(Of Integer)

        'Outcomes: 1) Returns a List of Refs in the specified Category
        '          2) Returns an Empty List if all went well but the Category has no stored Refs
        '          3) Same, but returns an empty list after reporting an error

        Dim EmptyList As New List(Of Integer)
        Dim AllCategories As Dictionary(Of String, String)
        Try
            AllCategories = hs4.GetAllCategories
        Catch ex As Exception
            hs4.WriteLog(Logging.ELogType.Error, "GetAllCategories exception: " & ex.Message, "GetRefsByCategoryName")
            Return EmptyList
        End Try
        ' The first category whose name equals CatName is used. Names are compared as stored,
        ' without trimming.
        For Each kvp As KeyValuePair(Of String, String) In AllCategories
            'Look For Name
            If kvp.Value = CatName Then
                Dim RefsList As List(Of Integer)
                Try
                    RefsList = hs4.GetRefsByCategoryId(kvp.Key)
                Catch ex As Exception
                    hs4.WriteLog(Logging.ELogType.Error, "GetRefsByCategory (for Category " & kvp.Value & ") exception" & ex.Message, "GetRefsByCategoryName")
                    Return EmptyList
                End Try
                Dim VerifiedRefsList As New List(Of Integer)
                ' Refs that no longer exist are dropped. A category whose refs are all gone
                ' therefore yields an empty list, just like an empty category.
                For Each Ref As Integer In RefsList
                    If hs4.DoesRefExist(Ref) Then
                        VerifiedRefsList.Add(Ref)
                    End If
                Next
                Return VerifiedRefsList
            End If
        Next
        ' Nothing is never returned. An unknown name gives the same empty list as an empty
        ' category, and only this log entry tells them apart.
        hs4.WriteLog(Logging.ELogType.Error, "Could not find Category " & CatName, "GetRefsByCategoryName")
        Return EmptyList

    End Function

#End Region

#Region "Comparing lists of Refs"

    ''' <summary>
    ''' Intersect keeps List1's order and drops duplicates. Example: {3,1,3,2} and {2,3} give {3,2}.
    ''' </summary>
    Public Function GetRefsInBothLists(List1 As List(Of Integer),
                                       List2 As List(Of Integer)) As List(Of Integer)

        'Returns the Refs that appear in both List1 and List2

        Return List1.Intersect(List2).ToList

    End Function

    ''' <summary>
    ''' Duplicates already in List1 are kept, and List2 items are appended once each if not already
    ''' present. Example: {1,1,2} and {2,3,3} give {1,1,2,3}.
    ''' </summary>
    Public Function GetRefsInEitherList(List1 As List(Of Integer),
                                        List2 As List(Of Integer)) As List(Of Integer)

        'Returns the Refs that appear in either List1 or List2

        Dim NewList As New List(Of Integer)(List1)
        For Each Item As Integer In List2
            If Not NewList.Contains(Item) Then NewList.Add(Item)
        Next
        Return NewList

    End Function

#End Region

#Region "Get Full Name of Device or Feature"

    Public Function GetFullnameByRef(hs4 As HomeSeer.PluginSdk.IHsController,
                                     DevRef As Integer) As String()

        'Retrieves the full name of a Device or Feature - Returns array with locations (1) or (2) being the full name.

        Dim Fullnames(1) As String

        ' Index 0 holds the parent device's full name. Index 1 holds the feature's own full name,
        ' or "" when DevRef is a device, and an unknown ref gives {"", ""}. Example: feature
        ' "Dimmer" under device "Lamp", both in "Upstairs" "Den", gives {"Upstairs Den Lamp",
        ' "Upstairs Den Dimmer"}.
        Dim d As HomeSeer.PluginSdk.Devices.AbstractHsDevice = hs4.GetDeviceByRef(DevRef)
        If d Is Nothing Then
            hs4.WriteLog(Logging.ELogType.Error, "GetFullnameByRef: DevRef " & DevRef.ToString & " not found", "tenGlobalMethods")
            Return {"", ""}
        End If
        Dim DeviceName As String = d.Name
        Dim DeviceLoc As String = d.Location
        Dim DeviceLoc2 As String = d.Location2
        If hs4.IsRefDevice(d.Ref) Then
            Fullnames(0) = (DeviceLoc2 & " " & DeviceLoc & " " & DeviceName).Trim
            Fullnames(1) = ""
            Return Fullnames 'If the Ref is for a Device already, we are done
        End If

        Fullnames(1) = (DeviceLoc2 & " " & DeviceLoc & " " & DeviceName).Trim

        'It is a Feature, go look up its parent
        Dim Parent As Integer
        Select Case d.Relationship
            Case ERelationship.Feature

                'Get the ParentRef of the referenced Device
                Dim ParentDevices As HashSet(Of Integer) = d.AssociatedDevices
                ' A feature must have exactly one associated device, its parent. Any other count
                ' leaves index 0 empty while index 1 already holds the feature's name.
                If ParentDevices.Count <> 1 Then
                    hs4.WriteLog(Logging.ELogType.Error, "DevRef " & d.Ref.ToString & " is marked as Feature but it has " & ParentDevices.Count.ToString & " Associated Devices", "GetFullNameByRef")
                    Fullnames(0) = ""
                    Return Fullnames
                Else
                    Parent = ParentDevices(0)
                    DeviceName = hs4.GetPropertyByRef(Parent, EProperty.Name).ToString
                    DeviceLoc = hs4.GetPropertyByRef(Parent, EProperty.Location).ToString
                    DeviceLoc2 = hs4.GetPropertyByRef(Parent, EProperty.Location2).ToString
                    Fullnames(0) = (DeviceLoc2 & " " & DeviceLoc & " " & DeviceName).Trim
                    Return Fullnames
                End If

            Case Else
                hs4.WriteLog(Logging.ELogType.Error, "GetFullnameByRef: DevRef " & d.Ref.ToString & " is marked as Feature but is not a Child", "tenGlobalMethods")
                Fullnames(0) = ""
                Return Fullnames

        End Select


    End Function

#End Region

#End Region

#Region "Save and Restore Devices"

#Region "Save"

#Region "Save - as List"

    Public Function SaveDeviceStates(hs4 As HomeSeer.PluginSdk.IHsController,
                                     SaveName As String,
                                     DevRefs As List(Of Integer)) As String

        'Saves the states of a List of Devices
        '  If a Device has a Range as the TargetValue, then the Device's Value property must also be within that range.
        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        Dim Value As Double
        Dim Index As Integer = 1
        Dim AllSaved As Boolean = True
        'Store in ini file all the devices that need to be saved
        For Each Ref As Integer In DevRefs
            Value = CDbl(hs4.GetPropertyByRef(Ref, EProperty.Value))
            ' Only values that some status control can produce are saved, either an exact
            ' TargetValue or any value inside a range control. This lets RestoreDeviceStates send
            ' them back by value.
            If ControlExists(hs4, Ref, Value) Then
                ' The index advances only for saved refs, so keys stay contiguous from 0001 even
                ' when refs are skipped. Example: refs 12, 15 and 20 with 15 skipped give
                ' Ref0001=0012, Ref0002=0020 and a count of 0002.
                hs4.SaveINISetting(SaveName, "Ref" & Format(Index, "0000"), Format(Ref, "0000"), "tenDeviceStates.ini")
                hs4.SaveINISetting(SaveName, "Value" & Format(Index, "0000"), Value.ToString, "tenDeviceStates.ini")
                Index += 1
            Else
                hs4.WriteLog(Logging.ELogType.Warning, "Cannot save Device, No Control for " & Ref.ToString & " with Value " & Value.ToString, "ten.SaveDeviceStates")
                AllSaved = False
            End If
        Next
        ' The count is written even when nothing was saved. An empty or fully skipped list
        ' therefore leaves this name restoring nothing.
        hs4.SaveINISetting(SaveName, "NumberOfSavedStates", Format(Index - 1, "0000"), "tenDeviceStates.ini")
        If AllSaved Then
            Return ""
        Else
            Return "Did not save all Devices, see HS4 log"
        End If

    End Function

#End Region

#Region "Save - By Category"

    Public Function SaveDeviceStates(hs4 As HomeSeer.PluginSdk.IHsController,
                                     SaveName As String,
                                     Category As String) As String

        'Saves the State of all Devices in a Category
        '  If a Device has a Range as the TargetValue, then the Device's Value property must also be within that range.
        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        'Get the List of Refs in the Category
        Dim DevRefs As List(Of Integer) = DeviceControls.GetRefsByCategoryName(hs4, Category)
        ' An empty or unknown category returns before anything is written, so an earlier save
        ' under the same name stays restorable.
        If DevRefs.Count < 1 Then Return "The supplied Category contained no Devices: " & Category

        Dim Value As Double
        Dim Index As Integer = 1
        Dim AllSaved As Boolean = True
        'Store in ini file all the devices that need to be saved
        For Each Ref As Integer In DevRefs
            Value = CDbl(hs4.GetPropertyByRef(Ref, EProperty.Value))
            If ControlExists(hs4, Ref, Value) Then
                hs4.SaveINISetting(SaveName, "Ref" & Format(Index, "0000"), Format(Ref, "0000"), "tenDeviceStates.ini")
                hs4.SaveINISetting(SaveName, "Value" & Format(Index, "0000"), Value.ToString, "tenDeviceStates.ini")
                Index += 1
            Else
                hs4.WriteLog(Logging.ELogType.Warning, "Cannot save Device, No Control for " & Ref.ToString & " with Value " & Value.ToString, "ten.SaveDeviceStates")
                AllSaved = False
            End If
        Next
        hs4.SaveINISetting(SaveName, "NumberOfSavedStates", Format(Index - 1, "0000"), "tenDeviceStates.ini")
        If AllSaved Then
            Return ""
        Else
            Return "Did not save all Devices, see HS4 log"
        End If

    End Function

#End Region

#Region "Save - by Array of Categories"

    Public Function SaveDeviceStates(hs4 As HomeSeer.PluginSdk.IHsController,
                                     SaveName As String,
                                     Categories As String()) As String

        'Saves the State of all Devices in one or more Categories
        '  If a Device has a Range as the TargetValue, then the Device's Value property must also be within that range.

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        'Verify Categories
        If IsNothing(Categories) Then Return "The supplied Categories is null"
        ' A category with no refs just adds nothing. If every category is empty, a count of 0000
        ' is still written below.
        If Categories.Count < 1 Then Return "The List of Categories contained no entries"

        'Build List of Refs
        Dim AllRefs As New List(Of Integer)
        ' A ref in several categories is saved once, at the position of its first category.
        For Each CategoryName As String In Categories
            Dim DevRefs As List(Of Integer) = DeviceControls.GetRefsByCategoryName(hs4, CategoryName)
            For Each Ref As Integer In DevRefs
                If Not AllRefs.Contains(Ref) Then
                    AllRefs.Add(Ref)
                End If
            Next
        Next

        Dim Value As Double
        Dim Index As Integer = 1
        Dim AllSaved As Boolean = True
        'Store in ini file all the devices that need to be saved
        For Each Ref As Integer In AllRefs
            Value = CDbl(hs4.GetPropertyByRef(Ref, EProperty.Value))
            If ControlExists(hs4, Ref, Value) Then
                hs4.SaveINISetting(SaveName, "Ref" & Format(Index, "0000"), Format(Ref, "0000"), "tenDeviceStates.ini")
                hs4.SaveINISetting(SaveName, "Value" & Format(Index, "0000"), Value.ToString, "tenDeviceStates.ini")
                Index += 1
            Else
                hs4.WriteLog(Logging.ELogType.Warning, "Cannot save Device, No Control for " & Ref.ToString & " with Value " & Value.ToString, "ten.SaveDeviceStates")
                AllSaved = False
            End If
        Next
        hs4.SaveINISetting(SaveName, "NumberOfSavedStates", Format(Index - 1, "0000"), "tenDeviceStates.ini")
        If AllSaved Then
            Return ""
        Else
            Return "Did not save all Devices, see HS4 log"
        End If

    End Function

#End Region

#End Region

#Region "Restore"

#Region "All Saves at Once"

    Public Function RestoreDeviceStates(hs4 As HomeSeer.PluginSdk.IHsController,
                                        SaveName As String,
                                        Optional Clear As Boolean = False) As String

        'Restores the state of ALL devices saved under SaveName.
        ' If Clear is True (default is False), then the saved state will be cleared after succesful restoration

        If IsNothing(hs4) Then Return "hs4 parameter is invalid"

        ' The default "0000" makes a name that was never saved, or was cleared, read as zero
        ' entries. In that case "" is returned without touching any device.
        Dim NumberOfSavedStates As Integer = CInt(hs4.GetINISetting(SaveName, "NumberOfSavedStates", "0000", "tenDeviceStates.ini"))
        If NumberOfSavedStates < 1 Then Return ""
        Dim Status As Boolean
        Dim DevRef As Integer
        Dim ValueToBe As Double
        ' Only indexes up to the stored count are read, in saved order. Entries with higher
        ' numbers left from an older, longer save are ignored.
        For index As Integer = 1 To NumberOfSavedStates
            DevRef = CInt(hs4.GetINISetting(SaveName, "Ref" & Format(index, "0000"), "0", "tenDeviceStates.ini"))
            ' A missing key reads as "0" and, like any ref below 1, stops the restore. Devices at
            ' earlier indexes have already been sent their values and stay that way, and Clear is
            ' not applied.
            If DevRef < 1 Then
                hs4.WriteLog(Logging.ELogType.Error, "Ref=0 for " & SaveName, "ten.DeviceStatesFromIni")
                Return "Invalid saved entry for " & SaveName
            End If
            ' A saved ref that no longer exists is logged and skipped; it does not make the
            ' restore fail.
            If hs4.DoesRefExist(DevRef) Then
                ValueToBe = CDbl(hs4.GetINISetting(SaveName, "Value" & Format(index, "0000"), "0", "tenDeviceStates.ini"))
                Try
                    Status = hs4.SendControlForFeatureByValue(DevRef, ValueToBe)
                Catch ex As Exception
                    hs4.WriteLog(Logging.ELogType.Error, "hs4.SendControlForFeatureByValue exception: " & ex.Message, "ten.RestoreDeviceStates")
                    Return "hs4.SendControlForFeatureByValue exception: " & ex.Message
                End Try
                ' The first failed send ends the restore with the same partial effect: earlier
                ' entries stay applied, later entries are not attempted and Clear is not applied.
                If Not Status Then
                    hs4.WriteLog(Logging.ELogType.Error, "hs4.SendControlForFeatureByValue Failed. Ref:" & DevRef.ToString & "  Value:" & ValueToBe.ToString, "ten.RestoreDeviceStates")
                    Return "hs4.SendControlForFeatureByValue Failed. Ref:" & DevRef.ToString & "  Value:" & ValueToBe.ToString
                End If
            Else
                hs4.WriteLog(Logging.ELogType.Error, "Saved Ref no longer exists, cannot be restored. Ref:" & DevRef.ToString, "ten.RestoreDeviceStates")
            End If
        Next
        ' Clearing only resets the count. The Ref and Value keys remain in the ini file but are no
        ' longer read.
        If Clear Then hs4.SaveINISetting(SaveName, "NumberOfSavedStates", "0000", "tenDeviceStates.ini")
        Return ""


    End Function

#End Region

#End Region

    Public Function RemoveDeviceStates(hs4 As HomeSeer.PluginSdk.IHsController,
                                       SaveName As String) As String

        ' This has the same effect as Clear in RestoreDeviceStates: the count goes to zero and the
        ' stored keys become unreachable.
        hs4.SaveINISetting(SaveName, "NumberOfSavedStates", "0000", "tenDeviceStates.ini")
        Return ""

    End Function

#End Region

#Region "Check if Devices are Off"

    Public Function IsOff(hs4 As HomeSeer.PluginSdk.IHsController,
                          FeatureRef As Integer) As Boolean

        ' A null hs4 or an unknown ref reads as not off.
        If IsNothing(hs4) Then Return False

        Dim TheFeature As HomeSeer.PluginSdk.Devices.HsFeature = hs4.GetFeatureByRef(FeatureRef)
        If IsNothing(TheFeature) Then
            hs4.WriteLog(Logging.ELogType.Error, FeatureRef.ToString & " is an invalid FeatureRef", "tenGlobalMethods.IsOff")
            Return False
        End If
        Dim OffControl As Devices.Controls.StatusControl = Nothing
        Dim OffControlExists As Boolean
        If TheFeature.HasControlForUse(Devices.Controls.EControlUse.Off) Then
            OffControl = TheFeature.GetFirstControlForUse(Devices.Controls.EControlUse.Off)
            If IsNothing(OffControl) Then
                OffControlExists = False
            Else
                OffControlExists = True
            End If
        Else
            OffControlExists = False
        End If
        ' The first test is that the value equals the target of the first Off-use control. If that
        ' fails, or there is no Off control, the displayed status is checked for OFF in any case.
        If OffControlExists Then
            If TheFeature.Value = OffControl.TargetValue Then
                Return True
            End If
        End If

        Dim Status As String = hs4.GetPropertyByRef(FeatureRef, EProperty.DisplayedStatus).ToString
        If Status.ToUpper.Contains("OFF") Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function AreAllOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              FeatureRefs As List(Of Integer)) As Boolean

        'This method returns True if ALL Features in the list are OFF

        If IsNothing(hs4) Then Return False
        ' An empty list returns True.
        For Each FeatureRef As Integer In FeatureRefs
            If Not IsOff(hs4, FeatureRef) Then
                Return False
            End If
        Next
        Return True

    End Function

    Public Function AreAllOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              Category As String) As Boolean

        'This method returns True if ALL Features in the Category are OFF

        If IsNothing(hs4) Then Return False

        ' An unknown or empty category yields an empty list, so the result is True.
        Dim RefsInCat As List(Of Integer) = GetRefsByCategoryName(hs4, Category)
        If IsNothing(RefsInCat) Then
            hs4.WriteLog(Logging.ELogType.Error, "The CategoryAttribute " & Category & " could not be found", "tenGlobalMethods.AreAllOff")
            Return False
        End If

        Dim AllOff As Boolean = True
        For Each FeatureRef As Integer In RefsInCat
            If Not IsOff(hs4, FeatureRef) Then
                Return False
            End If
        Next
        Return True

    End Function

    Public Function AreAllOff(hs4 As HomeSeer.PluginSdk.IHsController,
                              Categories As String()) As Boolean

        'This method returns True if ALL Features in the collection of Categories are OFF

        If IsNothing(hs4) Then Return False

        ' An empty array returns True, and an unknown category name counts as all off.
        For Each CategoryName As String In Categories
            If Not AreAllOff(hs4, CategoryName) Then
                Return False
            End If
        Next
        Return True

    End Function

#End Region

#Region "Private Calculation Methods"

    Friend Sub Trace(hs4 As HomeSeer.PluginSdk.IHsController, s As String)

        If DebugON Then
            Return
        End If

    End Sub

    Friend Function ControlExists(hs4 As HomeSeer.PluginSdk.IHsController,
                                  DevRef As Integer,
                                  Value As Double) As Boolean

        'First, assumes no Control exists for this Value
        Dim Found As Boolean = False

        'Make a list of all STATUS Controls
        Dim scControls As List(Of Devices.Controls.StatusControl) = hs4.GetStatusControlsByRef(DevRef)
        ' A feature with no status controls never has a value that can be saved.
        If scControls.Count < 1 Then Return False

        'Step through the Status Controls and see if the Value supplied matches either the TargetValue or the TargetRange of any Control
        For Each ThisStatus As Devices.Controls.StatusControl In scControls
            If ThisStatus.IsRange Then
                ' Range bounds are inclusive: with a range of 0 to 99, both 0 and 99 match.
                If Value >= ThisStatus.TargetRange.Min And Value <= ThisStatus.TargetRange.Max Then
                    Found = True
                    Exit For
                End If
            Else
                ' A non-range control needs an exact match of the Double value.
                If Value = ThisStatus.TargetValue Then
                    Found = True
                    Exit For
                End If
            End If
        Next
        Return Found

    End Function

    Friend Function GetControl(hs4 As HomeSeer.PluginSdk.IHsController,
                               FeatureRef As Integer,
                               TurnOn As Boolean,
                               Optional TryControlLabel As Boolean = False) As Devices.Controls.StatusControl

        'Returns the best On or Off Status Control for the Device
        '  Set TurnOn to True if you want an ON Control
        '  Set TurnOn to False if you want an OFF control
        '  * MUST be a Control, not a ControlGroup 
        ' Takes the first appropriate ControlLabel found
        'TryControlLabel is False by default, do NOT set to True if you want an ON or OFF control for a specific value
        ' (Currently not supporting knowing how to interpret Range TargetValues in the Control Labels)

        If IsNothing(hs4) Then Return Nothing

        Dim TheFeature As HomeSeer.PluginSdk.Devices.HsFeature
        Try
            ' An exception here is treated like an unknown ref: it is logged as an invalid
            ' FeatureRef and Nothing is returned.
            TheFeature = hs4.GetFeatureByRef(FeatureRef)
        Catch ex As Exception
            TheFeature = Nothing
        End Try
        If IsNothing(TheFeature) Then
            hs4.WriteLog(Logging.ELogType.Error, FeatureRef.ToString & " is an invalid FeatureRef", "tenGlobalMethods.GetControl")
            Return Nothing
        End If
        Dim TargetControl As Devices.Controls.StatusControl
        Try
            If TurnOn Then
                If Not TheFeature.HasControlForUse(Devices.Controls.EControlUse.On) Then
                    TargetControl = Nothing
                Else
                    TargetControl = TheFeature.GetFirstControlForUse(Devices.Controls.EControlUse.On)
                End If
            Else
                If Not TheFeature.HasControlForUse(Devices.Controls.EControlUse.Off) Then
                    TargetControl = Nothing
                Else
                    TargetControl = TheFeature.GetFirstControlForUse(Devices.Controls.EControlUse.Off)
                End If
            End If
        Catch ex As Exception
            TargetControl = Nothing
        End Try

        ' A control registered for the On or Off use always wins over the label search. An
        ' exception while looking it up counts as not found, so the label search can still run.
        If Not IsNothing(TargetControl) Then Return TargetControl

        'Try Labels
        If Not TryControlLabel Then Return Nothing

        Dim Label As String
        Dim ControlLabel As String
        Dim SearchTerm As String
        If TurnOn Then
            SearchTerm = " ON "
        Else
            SearchTerm = " OFF "
        End If
        Dim AllControls As List(Of Devices.Controls.StatusControl) = hs4.GetStatusControlsByRef(FeatureRef)
        If AllControls.Count < 1 Then Return Nothing
        For Each thisC As Devices.Controls.StatusControl In AllControls
            If Not thisC.IsRange Then
                Label = thisC.GetLabelForValue(thisC.TargetValue)
                ' Padding both ends makes this a whole-word match: "Turn On" matches " ON ", but
                ' "Online" does not. Only single-value controls are considered, and the first
                ' match in list order is returned.
                ControlLabel = " " & Label.ToUpper & " "
                If ControlLabel.Contains(SearchTerm) Then
                    Return thisC
                End If
            End If
        Next
        Return Nothing

    End Function

    Friend Function GetDimControl(hs4 As HomeSeer.PluginSdk.IHsController,
                                  FeatureRef As Integer) As HomeSeer.PluginSdk.Devices.Controls.StatusControl

        'Returns the Dim Control for the Device
        ' If one not found, then first checks for Range Status Control with DIM  in its Label (not case-sensitive)

        If IsNothing(hs4) Then Return Nothing

        Dim TheFeature As HomeSeer.PluginSdk.Devices.HsFeature
        Try
            TheFeature = hs4.GetFeatureByRef(FeatureRef)
        Catch ex As Exception
            TheFeature = Nothing
        End Try
        If IsNothing(TheFeature) Then
            hs4.WriteLog(Logging.ELogType.Error, FeatureRef.ToString & " is an invalid FeatureRef", "tenGlobalMethods.GetDimControl")
            Return Nothing
        End If
        Dim TargetControl As HomeSeer.PluginSdk.Devices.Controls.StatusControl
        Try
            If Not TheFeature.HasControlForUse(Devices.Controls.EControlUse.[Dim]) Then
                TargetControl = Nothing
            Else
                TargetControl = TheFeature.GetFirstControlForUse(Devices.Controls.EControlUse.[Dim])
            End If
        Catch ex As Exception
            TargetControl = Nothing
        End Try
        ' A Dim-use control that is not a range is never returned. The search then falls through
        ' to the label scan, which also only accepts range controls.
        If Not IsNothing(TargetControl) Then
            If TargetControl.IsRange Then Return TargetControl
        End If

        'Try Labels
        Dim Label As String
        Dim ControlLabel As String
        ' The label below is padded with spaces, so this term only matches DIM as a whole word:
        ' "Dim Level" matches, "Dimmer" does not.
        Dim SearchTerm As String = " DIM "
        Dim AllControls As List(Of Devices.Controls.StatusControl) = hs4.GetStatusControlsByRef(FeatureRef)
        If AllControls.Count < 1 Then Return Nothing
        For Each thisC As Devices.Controls.StatusControl In AllControls
            If thisC.IsRange Then
                ' For a range control the label is taken for its TargetValue. The first range
                ' control in list order whose label holds the term wins.
                Label = thisC.GetLabelForValue(thisC.TargetValue)
                ControlLabel = " " & Label.ToUpper & " "
                If ControlLabel.Contains(SearchTerm) Then
                    Return thisC
                End If
            End If
        Next
        Return Nothing

    End Function

#End Region

End Module
