' Stand-in for the HS4 plug-in SDK types that DeviceControls calls; no registry serves the SDK. Written from
' the module's calls: the members it uses, plus what StandIn.Hs4Host needs to hold its devices and features.

Namespace HomeSeer.PluginSdk

    ''' <summary>
    ''' The HS4 host as a plug-in sees it. StandIn.Hs4Host implements it.
    ''' </summary>
    Public Interface IHsController

        Function SendControlForFeatureByValue(FeatureRef As Integer, Value As Double) As Boolean
        Sub WriteLog(LogType As Logging.ELogType, Message As String, Source As String)
        Function GetPropertyByRef(DevRef As Integer, PropertyName As EProperty) As Object
        Function GetStatusControlsByRef(FeatureRef As Integer) As List(Of StatusControl)
        Function GetAllCategories() As Dictionary(Of String, String)
        Function GetRefsByCategoryId(CategoryId As String) As List(Of Integer)
        Function DoesRefExist(DevRef As Integer) As Boolean
        Function GetDeviceByRef(DevRef As Integer) As AbstractHsDevice
        Function IsRefDevice(DevRef As Integer) As Boolean
        Sub SaveINISetting(Section As String, Key As String, Value As String, FileName As String)
        Function GetINISetting(Section As String, Key As String, DefaultValue As String, FileName As String) As String
        Function GetFeatureByRef(FeatureRef As Integer) As HsFeature

    End Interface

End Namespace

Namespace HomeSeer.PluginSdk.Logging

    Public Enum ELogType
        Warning
        [Error]
    End Enum

End Namespace

Namespace HomeSeer.PluginSdk.Devices

    Public Enum EProperty
        Value
        DisplayedStatus
        Name
        Location
        Location2
    End Enum

    Public Enum ERelationship
        NotSet
        Device
        Feature
    End Enum

    ''' <summary>
    ''' What a device and a feature share. A feature's AssociatedDevices holds its parent device.
    ''' </summary>
    Public MustInherit Class AbstractHsDevice

        Public Property Ref As Integer
        Public Property Name As String = ""
        Public Property Location As String = ""
        Public Property Location2 As String = ""
        Public Property Relationship As ERelationship
        Public Property AssociatedDevices As New HashSet(Of Integer)

    End Class

    Public Class HsDevice
        Inherits AbstractHsDevice

        Public Sub New()

            'A device is marked as a Device

            Relationship = ERelationship.Device

        End Sub

    End Class

    Public Class HsFeature
        Inherits AbstractHsDevice

        Public Property Value As Double
        Public Property StatusControls As New List(Of StatusControl)

        Public Sub New()

            'A feature is marked as a Feature

            Relationship = ERelationship.Feature

        End Sub

        Public Function HasControlForUse(Use As EControlUse) As Boolean

            'True when one of the feature's status controls has this use

            Return GetFirstControlForUse(Use) IsNot Nothing

        End Function

        Public Function GetFirstControlForUse(Use As EControlUse) As StatusControl

            'Returns the first status control with this use, or Nothing

            Return StatusControls.FirstOrDefault(Function(c) c.ControlUse = Use)

        End Function

    End Class

End Namespace

Namespace HomeSeer.PluginSdk.Devices.Controls

    Public Enum EControlUse
        NotSpecified
        [On]
        Off
        [Dim]
    End Enum

    Public Class ValueRange

        Public Property Min As Double
        Public Property Max As Double

        Public Sub New(Min As Double, Max As Double)

            'A range of values, both ends included

            Me.Min = Min
            Me.Max = Max

        End Sub

    End Class

    ''' <summary>
    ''' A control of a feature: one TargetValue, or a TargetRange when it has one.
    ''' </summary>
    Public Class StatusControl

        Public Property TargetValue As Double
        Public Property TargetRange As ValueRange
        Public Property Label As String = ""
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified

        Public ReadOnly Property IsRange As Boolean
            Get
                Return TargetRange IsNot Nothing
            End Get
        End Property

        Public Function TakesValue(Value As Double) As Boolean

            'True when Value is the TargetValue, or lies inside the TargetRange

            If IsRange Then Return Value >= TargetRange.Min And Value <= TargetRange.Max
            Return Value = TargetValue

        End Function

        Public Function GetLabelForValue(Value As Double) As String

            'The Label, followed by the Value for a range control

            If IsRange Then Return Label & " " & Value.ToString
            Return Label

        End Function

    End Class

End Namespace
