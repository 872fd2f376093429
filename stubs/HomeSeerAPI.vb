' Stand-in for the HS3 API types that DeviceControls calls; no registry serves them. Written from the module's
' calls: the members it uses, plus what StandIn.Hs3Host needs to hold its devices and controls.

Namespace HomeSeerAPI

    ''' <summary>
    ''' The HS3 host as a plug-in sees it. StandIn.Hs3Host implements it.
    ''' </summary>
    Public Interface IHSApplication

        Function CAPIControlHandler(Control As CAPIControl) As CAPIControlResponse
        Function CAPIGetSingleControlByUse(DevRef As Integer, Use As ePairControlUse) As CAPIControl
        Function CAPIGetStatus(DevRef As Integer) As CAPIStatus
        Function CAPIGetControl(DevRef As Integer) As CAPIControl()
        Function GetDeviceRefByName(DeviceName As String) As Integer
        Sub WriteLogEx(LogType As String, Message As String, Colour As String)
        Function GetDeviceByRef(DevRef As Integer) As Object

    End Interface

    Public Enum ePairControlUse
        Not_Specified
        _On
        _Off
    End Enum

End Namespace

Namespace HomeSeerAPI.Enums

    Public Enum eRelationship
        Parent_Root = 2
        Standalone = 3
        Child = 4
    End Enum

End Namespace

Namespace HomeSeerAPI.CAPI

    Public Enum CAPIControlResponse
        All_Success
        All_Failed
    End Enum

    ''' <summary>
    ''' A control of a device. The host sets Ref, and CCIndex to the control's place in CAPIGetControl's array.
    ''' </summary>
    Public Class CAPIControl

        Public Property Ref As Integer
        Public Property CCIndex As Integer
        Public Property ControlValue As Double
        Public Property ControlUse As ePairControlUse = ePairControlUse.Not_Specified
        Public Property Label As String = ""

    End Class

    Public Class CAPIStatus

        Public Property Value As Double
        Public Property Status As String = ""

    End Class

End Namespace

Namespace Scheduler.Classes

    ''' <summary>
    ''' An HS3 device. Each property is read through a function that takes the host.
    ''' </summary>
    Public Class DeviceClass

        Private ReadOnly DevRef As Integer
        Private ReadOnly DevName As String
        Private ReadOnly DevRelationship As Enums.eRelationship
        Private ReadOnly DevLocation As String
        Private ReadOnly DevLocation2 As String
        Private ReadOnly DevAssociatedDevices As Integer()

        Public Sub New(Ref As Integer,
                       Name As String,
                       Relationship As Enums.eRelationship,
                       Optional Location As String = "",
                       Optional Location2 As String = "",
                       Optional AssociatedDevices As Integer() = Nothing)

            'A device: a parent lists its features' refs in AssociatedDevices, a child its parent's

            DevRef = Ref
            DevName = Name
            DevRelationship = Relationship
            DevLocation = Location
            DevLocation2 = Location2
            DevAssociatedDevices = If(AssociatedDevices, {})

        End Sub

        Public Function Ref(hs As IHSApplication) As Integer
            'The device's ref
            Return DevRef
        End Function

        Public Function Name(hs As IHSApplication) As String
            'The device's name
            Return DevName
        End Function

        Public Function Location(hs As IHSApplication) As String
            'The device's location
            Return DevLocation
        End Function

        Public Function Location2(hs As IHSApplication) As String
            'The device's second location
            Return DevLocation2
        End Function

        Public Function Relationship(hs As IHSApplication) As Enums.eRelationship
            'Parent_Root, Standalone or Child
            Return DevRelationship
        End Function

        Public Function AssociatedDevices(hs As IHSApplication) As Integer()
            'A parent's feature refs, or a child's parent ref
            Return DevAssociatedDevices
        End Function

    End Class

End Namespace
