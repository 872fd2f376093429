' Stand-in HS3 host: a plain replacement for the host program that loads a plug-in, not a rebuild of it. It
' holds the devices, their values and their controls that its caller puts in, runs controls on them, and
' writes its log to the console.

Namespace StandIn

    Public Class Hs3Host
        Implements IHSApplication

        Private ReadOnly AllDevices As New Dictionary(Of Integer, DeviceClass)
        Private ReadOnly Values As New Dictionary(Of Integer, Double)
        Private ReadOnly DeviceCapiControls As New Dictionary(Of Integer, CAPIControl())

#Region "Put in by the caller"

        Public Sub Add(Device As DeviceClass, Value As Double, ParamArray CapiControls() As CAPIControl)

            'Holds a device with its value and controls. Each control gets the device's Ref, and its place as CCIndex

            Dim DevRef As Integer = Device.Ref(Me)
            For i As Integer = 0 To CapiControls.Length - 1
                CapiControls(i).Ref = DevRef
                CapiControls(i).CCIndex = i
            Next
            AllDevices(DevRef) = Device
            Values(DevRef) = Value
            DeviceCapiControls(DevRef) = CapiControls

        End Sub

#End Region

#Region "Controls and Status"

        Public Function CAPIControlHandler(Control As CAPIControl) As CAPIControlResponse Implements IHSApplication.CAPIControlHandler

            'Sets the device's value when one of its controls has the ControlValue

            If Control Is Nothing OrElse Not AllDevices.ContainsKey(Control.Ref) Then Return CAPIControlResponse.All_Failed
            If Not DeviceCapiControls(Control.Ref).Any(Function(c) c.ControlValue = Control.ControlValue) Then Return CAPIControlResponse.All_Failed
            Values(Control.Ref) = Control.ControlValue
            Return CAPIControlResponse.All_Success

        End Function

        Public Function CAPIGetSingleControlByUse(DevRef As Integer, Use As ePairControlUse) As CAPIControl Implements IHSApplication.CAPIGetSingleControlByUse

            'The device's first control with this use, or Nothing

            Return CAPIGetControl(DevRef).FirstOrDefault(Function(c) c.ControlUse = Use)

        End Function

        Public Function CAPIGetControl(DevRef As Integer) As CAPIControl() Implements IHSApplication.CAPIGetControl

            'The device's controls, none for an unknown ref

            Dim Found As CAPIControl() = Nothing
            Return If(DeviceCapiControls.TryGetValue(DevRef, Found), Found, {})

        End Function

        Public Function CAPIGetStatus(DevRef As Integer) As CAPIStatus Implements IHSApplication.CAPIGetStatus

            'The device's value, with the label of the control that has it as Status; Nothing for an unknown ref

            If Not AllDevices.ContainsKey(DevRef) Then Return Nothing
            Dim Current As CAPIControl = CAPIGetControl(DevRef).FirstOrDefault(Function(c) c.ControlValue = Values(DevRef))
            Return New CAPIStatus With {.Value = Values(DevRef), .Status = If(Current Is Nothing, "", Current.Label)}

        End Function

#End Region

#Region "Devices and Log"

        Public Function GetDeviceRefByName(DeviceName As String) As Integer Implements IHSApplication.GetDeviceRefByName

            'The ref of the first device with this name, ignoring case, or -1

            For Each d As DeviceClass In AllDevices.Values
                If d.Name(Me).Equals(DeviceName, StringComparison.OrdinalIgnoreCase) Then Return d.Ref(Me)
            Next
            Return -1

        End Function

        Public Function GetDeviceByRef(DevRef As Integer) As Object Implements IHSApplication.GetDeviceByRef

            'The DeviceClass, or Nothing

            Dim d As DeviceClass = Nothing
            AllDevices.TryGetValue(DevRef, d)
            Return d

        End Function

        Public Sub WriteLogEx(LogType As String, Message As String, Colour As String) Implements IHSApplication.WriteLogEx

            'Writes the entry to the console

            Console.WriteLine(LogType & " " & Message)

        End Sub

#End Region

    End Class

End Namespace
