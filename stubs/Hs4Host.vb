' Stand-in HS4 host: a plain replacement for the host program that loads a plug-in, not a rebuild of it. It
' holds the devices, features and categories that its caller puts in, sends values to features, keeps INI
' settings in real files in the folder it is given, and writes its log to the console.

Namespace StandIn

    Public Class Hs4Host
        Implements IHsController

        Private ReadOnly AllDevices As New Dictionary(Of Integer, AbstractHsDevice)
        Private ReadOnly Categories As New Dictionary(Of String, (Name As String, Refs As List(Of Integer)))
        Private ReadOnly IniFolder As String

        Public Sub New(IniFolder As String)

            'IniFolder holds the files of SaveINISetting and GetINISetting

            Me.IniFolder = IniFolder

        End Sub

#Region "Put in by the caller"

        Public Sub Add(Device As AbstractHsDevice)

            'Holds a device or a feature under its Ref

            AllDevices(Device.Ref) = Device

        End Sub

        Public Sub AddCategory(CategoryId As String, CategoryName As String, ParamArray Refs() As Integer)

            'Holds a category with the refs in it

            Categories(CategoryId) = (CategoryName, Refs.ToList)

        End Sub

#End Region

#Region "Devices and Features"

        Public Function SendControlForFeatureByValue(FeatureRef As Integer, Value As Double) As Boolean Implements IHsController.SendControlForFeatureByValue

            'Sets the feature's Value when one of its status controls takes it

            Dim TheFeature As HsFeature = GetFeatureByRef(FeatureRef)
            If TheFeature Is Nothing OrElse Not TheFeature.StatusControls.Any(Function(c) c.TakesValue(Value)) Then Return False
            TheFeature.Value = Value
            Return True

        End Function

        Public Function GetPropertyByRef(DevRef As Integer, PropertyName As EProperty) As Object Implements IHsController.GetPropertyByRef

            'Returns the property, or Nothing for an unknown ref or a device's Value and DisplayedStatus

            Dim d As AbstractHsDevice = GetDeviceByRef(DevRef)
            If d Is Nothing Then Return Nothing
            Select Case PropertyName
                Case EProperty.Name
                    Return d.Name
                Case EProperty.Location
                    Return d.Location
                Case EProperty.Location2
                    Return d.Location2
            End Select
            Dim TheFeature As HsFeature = TryCast(d, HsFeature)
            If TheFeature Is Nothing Then Return Nothing
            If PropertyName = EProperty.Value Then Return TheFeature.Value
            ' The displayed status is the label of the first control that takes the current value
            Dim Current As StatusControl = TheFeature.StatusControls.FirstOrDefault(Function(c) c.TakesValue(TheFeature.Value))
            Return If(Current Is Nothing, "", Current.GetLabelForValue(TheFeature.Value))

        End Function

        Public Function GetStatusControlsByRef(FeatureRef As Integer) As List(Of StatusControl) Implements IHsController.GetStatusControlsByRef

            'The feature's status controls, or an empty list

            Dim TheFeature As HsFeature = GetFeatureByRef(FeatureRef)
            Return If(TheFeature Is Nothing, New List(Of StatusControl), TheFeature.StatusControls)

        End Function

        Public Function DoesRefExist(DevRef As Integer) As Boolean Implements IHsController.DoesRefExist

            'True for the ref of a device or feature that is held

            Return AllDevices.ContainsKey(DevRef)

        End Function

        Public Function GetDeviceByRef(DevRef As Integer) As AbstractHsDevice Implements IHsController.GetDeviceByRef

            'The device or feature, or Nothing

            Dim d As AbstractHsDevice = Nothing
            AllDevices.TryGetValue(DevRef, d)
            Return d

        End Function

        Public Function IsRefDevice(DevRef As Integer) As Boolean Implements IHsController.IsRefDevice

            'True when the ref is marked as a Device

            Dim d As AbstractHsDevice = GetDeviceByRef(DevRef)
            Return d IsNot Nothing AndAlso d.Relationship = ERelationship.Device

        End Function

        Public Function GetFeatureByRef(FeatureRef As Integer) As HsFeature Implements IHsController.GetFeatureByRef

            'The feature, or Nothing for an unknown ref or a device

            Return TryCast(GetDeviceByRef(FeatureRef), HsFeature)

        End Function

#End Region

#Region "Categories"

        Public Function GetAllCategories() As Dictionary(Of String, String) Implements IHsController.GetAllCategories

            'Category ids to names

            Return Categories.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value.Name)

        End Function

        Public Function GetRefsByCategoryId(CategoryId As String) As List(Of Integer) Implements IHsController.GetRefsByCategoryId

            'The refs in the category; an unknown id throws KeyNotFoundException

            Return New List(Of Integer)(Categories(CategoryId).Refs)

        End Function

#End Region

#Region "INI Settings and Log"

        Public Sub SaveINISetting(Section As String, Key As String, Value As String, FileName As String) Implements IHsController.SaveINISetting

            'Writes Key=Value into [Section] of FileName, adding the file, section or key where missing

            Dim Lines As List(Of String) = ReadIni(FileName)
            Dim SectionEnd As Integer
            Dim KeyLine As Integer = FindKey(Lines, Section, Key, SectionEnd)
            Dim Entry As String = Key & "=" & Value
            If KeyLine >= 0 Then
                Lines(KeyLine) = Entry
            ElseIf SectionEnd >= 0 Then
                Lines.Insert(SectionEnd, Entry)
            Else
                Lines.Add("[" & Section & "]")
                Lines.Add(Entry)
            End If
            File.WriteAllLines(Path.Combine(IniFolder, FileName), Lines)

        End Sub

        Public Function GetINISetting(Section As String, Key As String, DefaultValue As String, FileName As String) As String Implements IHsController.GetINISetting

            'Reads Key from [Section] of FileName, or returns DefaultValue for a missing file, section or key

            Dim Lines As List(Of String) = ReadIni(FileName)
            Dim KeyLine As Integer = FindKey(Lines, Section, Key, Nothing)
            If KeyLine < 0 Then Return DefaultValue
            Return Lines(KeyLine).Substring(Lines(KeyLine).IndexOf("="c) + 1).Trim

        End Function

        Private Function ReadIni(FileName As String) As List(Of String)

            'The lines of the INI file, none when it does not exist

            Dim FilePath As String = Path.Combine(IniFolder, FileName)
            If Not File.Exists(FilePath) Then Return New List(Of String)
            Return File.ReadAllLines(FilePath).ToList

        End Function

        Private Shared Function FindKey(Lines As List(Of String), Section As String, Key As String, ByRef SectionEnd As Integer) As Integer

            'Returns the line of Key in Section, or -1. SectionEnd is the line after the section, or -1 when it is missing

            SectionEnd = -1
            Dim InSection As Boolean = False
            For i As Integer = 0 To Lines.Count - 1
                Dim Line As String = Lines(i).Trim
                If Line.StartsWith("[") Then
                    If InSection Then
                        SectionEnd = i
                        Return -1
                    End If
                    InSection = Line.Equals("[" & Section & "]", StringComparison.OrdinalIgnoreCase)
                    If InSection Then SectionEnd = Lines.Count
                ElseIf InSection AndAlso Line.Contains("="c) AndAlso Line.Split("="c)(0).Trim.Equals(Key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            Next
            Return -1

        End Function

        Public Sub WriteLog(LogType As Logging.ELogType, Message As String, Source As String) Implements IHsController.WriteLog

            'Writes the entry to the console

            Console.WriteLine(LogType.ToString & " [" & Source & "] " & Message)

        End Sub

#End Region

    End Class

End Namespace
