' Stand-in for the maker's VALSALOR.Tools library (not available here): only the members the
' JobServer library calls, written from its callers.
Imports System.ComponentModel

Namespace OrderedPropertyGrid

    ''' <summary>
    ''' Position of a property in a PropertyGrid whose type uses PropertySorter.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class PropertyOrderAttribute
        Inherits Attribute

        Private ReadOnly _Order As Integer

        Public Sub New(ByVal order_p As Integer)
            _Order = order_p
        End Sub

        Public ReadOnly Property Order() As Integer
            Get
                Return _Order
            End Get
        End Property
    End Class

    ''' <summary>
    ''' TypeConverter that hands a PropertyGrid the object's properties sorted by PropertyOrder;
    ''' properties without it follow, by name.
    ''' </summary>
    Public Class PropertySorter
        Inherits ExpandableObjectConverter

        Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes As Attribute()) As PropertyDescriptorCollection
            Dim properties_lc = TypeDescriptor.GetProperties(value, attributes)
            Dim names_lc = properties_lc.Cast(Of PropertyDescriptor)().
                OrderBy(Function(p) If(CType(p.Attributes(GetType(PropertyOrderAttribute)), PropertyOrderAttribute)?.Order, Integer.MaxValue)).
                ThenBy(Function(p) p.Name).
                Select(Function(p) p.Name).ToArray()
            Return properties_lc.Sort(names_lc)
        End Function
    End Class

End Namespace
