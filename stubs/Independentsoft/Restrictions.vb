' Stand-in for the property paths, restrictions and paging view of the Independentsoft.Exchange EWS
' client (not available here): the Exchange stand-in evaluates them on the items and folders it holds.
Namespace Independentsoft.Exchange

    ''' <summary>Names a property of an item or folder (the property of the same name of its class).</summary>
    <Serializable>
    Public Class PropertyPath
        Friend ReadOnly Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Friend Overridable Function GetValue(ByVal target As Object) As Object
            Dim prop = target.GetType().GetProperty(Name)
            Return If(prop Is Nothing, Nothing, prop.GetValue(target))
        End Function

        Friend Sub SetValue(ByVal target As Object, ByVal value As Object)
            Dim prop = target.GetType().GetProperty(Name)
            If prop Is Nothing OrElse Not prop.CanWrite Then Throw New ServiceRequestException("The property " & Name & " cannot be set on this item.")
            prop.SetValue(target, CTypeDynamic(value, prop.PropertyType))
        End Sub
    End Class

    Public Enum StandardPropertySet
        Common
    End Enum

    Public Enum MapiPropertyType
        [String]
    End Enum

    ''' <summary>A named extended property: matched by name and property set.</summary>
    <Serializable>
    Public Class PropertyName
        Inherits PropertyPath

        Friend ReadOnly PropertySet As StandardPropertySet

        Public Sub New(ByVal name As String, ByVal propertySet As StandardPropertySet, ByVal type As MapiPropertyType)
            MyBase.New(name)
            Me.PropertySet = propertySet
        End Sub

        Friend Overrides Function GetValue(ByVal target As Object) As Object
            Dim item = TryCast(target, Item)
            If item Is Nothing Then Return Nothing
            Return item.ExtendedProperties.Find(Function(p) p.Name.Name = Name AndAlso p.Name.PropertySet = PropertySet)?.Value
        End Function
    End Class

    Public NotInheritable Class ItemPropertyPath
        Public Shared ReadOnly Subject As New PropertyPath("Subject")
        Public Shared ReadOnly BodyPlainText As New PropertyPath("BodyPlainText")
        Public Shared ReadOnly HasAttachments As New PropertyPath("HasAttachments")
    End Class

    Public NotInheritable Class ContactPropertyPath
        Public Shared ReadOnly GivenName As New PropertyPath("GivenName")
        Public Shared ReadOnly Surname As New PropertyPath("Surname")
        Public Shared ReadOnly CompanyName As New PropertyPath("CompanyName")
        Public Shared ReadOnly BusinessPhone As New PropertyPath("BusinessPhone")
        Public Shared ReadOnly Email1Address As New PropertyPath("Email1Address")
        Public Shared ReadOnly Email1DisplayName As New PropertyPath("Email1DisplayName")
        Public Shared ReadOnly Email1DisplayAs As New PropertyPath("Email1DisplayAs")
        Public Shared ReadOnly AllPropertyPaths As IList(Of PropertyPath) = {ItemPropertyPath.Subject, ItemPropertyPath.BodyPlainText, GivenName, Surname, CompanyName, BusinessPhone, Email1Address, Email1DisplayName, Email1DisplayAs}
    End Class

    Public NotInheritable Class AppointmentPropertyPath
        Public Shared ReadOnly StartTime As New PropertyPath("StartTime")
        Public Shared ReadOnly EndTime As New PropertyPath("EndTime")
        Public Shared ReadOnly Location As New PropertyPath("Location")
        Public Shared ReadOnly InstanceType As New PropertyPath("InstanceType")
        Public Shared ReadOnly AllPropertyPaths As IList(Of PropertyPath) = {ItemPropertyPath.Subject, ItemPropertyPath.BodyPlainText, StartTime, EndTime, Location, InstanceType}
    End Class

    Public NotInheritable Class MessagePropertyPath
        Public Shared ReadOnly IsRead As New PropertyPath("IsRead")
        Public Shared ReadOnly ReceivedTime As New PropertyPath("ReceivedTime")
    End Class

    Public NotInheritable Class FolderPropertyPath
        Public Shared ReadOnly FolderClass As New PropertyPath("FolderClass")
        Public Shared ReadOnly AllPropertyPaths As IList(Of PropertyPath) = {FolderClass, New PropertyPath("DisplayName")}
    End Class

    ''' <summary>A new value for one property, for UpdateItem.</summary>
    Public Class [Property]
        Friend ReadOnly Path As PropertyPath
        Friend ReadOnly Value As Object

        Public Sub New(ByVal path As PropertyPath, ByVal value As Object)
            Me.Path = path
            Me.Value = value
        End Sub
    End Class

    Public MustInherit Class Restriction
        Friend MustOverride Function Matches(ByVal target As Object) As Boolean
    End Class

    ''' <summary>Compares a property with a value: strings without regard to case, other values by their
    ''' own order. An item without the property matches no comparison.</summary>
    Public MustInherit Class PropertyComparison
        Inherits Restriction

        Private ReadOnly _path As PropertyPath
        Private ReadOnly _value As Object

        Protected Sub New(ByVal path As PropertyPath, ByVal value As Object)
            _path = path
            _value = value
        End Sub

        Protected MustOverride Function Holds(ByVal comparison As Integer) As Boolean

        Friend Overrides Function Matches(ByVal target As Object) As Boolean
            Dim actual = _path.GetValue(target)
            If actual Is Nothing OrElse _value Is Nothing Then Return False
            If TypeOf actual Is String Then Return Holds(String.Compare(CStr(actual), _value.ToString(), StringComparison.OrdinalIgnoreCase))
            Return Holds(DirectCast(actual, IComparable).CompareTo(Convert.ChangeType(_value, actual.GetType())))
        End Function
    End Class

    Public Class IsEqualTo
        Inherits PropertyComparison

        Public Sub New(ByVal path As PropertyPath, ByVal value As Object)
            MyBase.New(path, value)
        End Sub

        Protected Overrides Function Holds(ByVal comparison As Integer) As Boolean
            Return comparison = 0
        End Function
    End Class

    Public Class IsGreaterThanOrEqualTo
        Inherits PropertyComparison

        Public Sub New(ByVal path As PropertyPath, ByVal value As Object)
            MyBase.New(path, value)
        End Sub

        Protected Overrides Function Holds(ByVal comparison As Integer) As Boolean
            Return comparison >= 0
        End Function
    End Class

    Public Class IsLessThanOrEqualTo
        Inherits PropertyComparison

        Public Sub New(ByVal path As PropertyPath, ByVal value As Object)
            MyBase.New(path, value)
        End Sub

        Protected Overrides Function Holds(ByVal comparison As Integer) As Boolean
            Return comparison <= 0
        End Function
    End Class

    Public Enum ContainmentMode
        FullString
        Prefixed
        Substring
    End Enum

    Public Enum ContainmentComparison
        Exact
        IgnoreCase
    End Enum

    Public Class Contains
        Inherits Restriction

        Private ReadOnly _path As PropertyPath
        Private ReadOnly _value As String
        Private ReadOnly _mode As ContainmentMode
        Private ReadOnly _comparison As StringComparison

        Public Sub New(ByVal path As PropertyPath, ByVal value As String, ByVal mode As ContainmentMode, ByVal comparison As ContainmentComparison)
            _path = path
            _value = value
            _mode = mode
            _comparison = If(comparison = ContainmentComparison.IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        End Sub

        Friend Overrides Function Matches(ByVal target As Object) As Boolean
            Dim actual = TryCast(_path.GetValue(target), String)
            If actual Is Nothing OrElse _value Is Nothing Then Return False
            Select Case _mode
                Case ContainmentMode.Prefixed : Return actual.StartsWith(_value, _comparison)
                Case ContainmentMode.Substring : Return actual.IndexOf(_value, _comparison) >= 0
                Case Else : Return String.Equals(actual, _value, _comparison)
            End Select
        End Function
    End Class

    Public Class [And]
        Inherits Restriction

        Private ReadOnly _restrictions As New List(Of Restriction)

        Public Sub New(ByVal ParamArray restrictions As Restriction())
            _restrictions.AddRange(restrictions)
        End Sub

        Public Sub New(ByVal restrictions As IList(Of Restriction))
            _restrictions.AddRange(restrictions)
        End Sub

        Friend Overrides Function Matches(ByVal target As Object) As Boolean
            Return _restrictions.All(Function(r) r.Matches(target))
        End Function
    End Class

    Public Enum IndexBasePoint
        Beginning
    End Enum

    ''' <summary>One page of a FindItem result: at most MaxEntriesReturned items from Offset on.</summary>
    Public Class IndexedPageView
        Friend ReadOnly Offset As Integer
        Friend ReadOnly MaxEntriesReturned As Integer

        Public Sub New(ByVal offset As Integer, ByVal basePoint As IndexBasePoint, ByVal maxEntriesReturned As Integer)
            Me.Offset = offset
            Me.MaxEntriesReturned = maxEntriesReturned
        End Sub
    End Class

End Namespace
