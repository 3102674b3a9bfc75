' Presents an object to property-browsing components with only a chosen set of its properties
' visible. The base descriptor comes from the object's own type-descriptor provider, and both
' GetProperties overloads pass their result through Filter. GetPropertyOwner returns the wrapped
' object, so edits made through the kept descriptors reach it.
Imports System.ComponentModel

Friend NotInheritable Class AnalysisPropertyView
    Inherits CustomTypeDescriptor

    Private ReadOnly instance As Object
    Private ReadOnly names As HashSet(Of String)

    Public Sub New(value As Object, properties As IEnumerable(Of String))
        MyBase.New(TypeDescriptor.GetProvider(value).GetTypeDescriptor(value))
        instance = value
        ' Names are matched exactly and case-sensitively, and names with no matching property are
        ' ignored.
        names = New HashSet(Of String)(properties)
    End Sub

    Public Overrides Function GetProperties() As PropertyDescriptorCollection
        Return Filter(MyBase.GetProperties())
    End Function

    Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
        Return Filter(MyBase.GetProperties(attributes))
    End Function

    Public Overrides Function GetPropertyOwner(pd As PropertyDescriptor) As Object
        Return instance
    End Function

    Private Function Filter(properties As PropertyDescriptorCollection) As PropertyDescriptorCollection
        ' The filtered collection keeps the base order and is created read-only.
        Return New PropertyDescriptorCollection((From p As PropertyDescriptor In properties
            Where names.Contains(p.Name)).ToArray(), True)
    End Function
End Class
