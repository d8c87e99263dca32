Imports System.ComponentModel

''' <summary>
''' A property of a property, such as Customer.Name on an order: it reads and writes the child
''' property on the object the parent property holds, and is named "Parent.Child". It carries the
''' child's attributes, so its ALTALIOAttribute is the child's.
''' </summary>
Public Class MyPropertyDescriptor
    Inherits PropertyDescriptor

    Private mChild As PropertyDescriptor
    Private mParent As PropertyDescriptor
    Private mReadOnly As Boolean

    Public Sub New(ByVal Child As PropertyDescriptor, ByVal Parent As PropertyDescriptor, ByVal [ReadOnly] As Boolean)
        MyBase.New(Parent.Name & "." & Child.Name, Child.Attributes.Cast(Of Attribute).ToArray)
        mChild = Child
        mParent = Parent
        mReadOnly = [ReadOnly]
    End Sub

    ''' <summary>
    ''' The parent's shown name and the child's, such as "Kunde Navn".
    ''' </summary>
    Public ReadOnly Property GlobalizedName() As String
        Get
            Return ShownName(mParent) & " " & ShownName(mChild)
        End Get
    End Property

    Private Shared Function ShownName(ByVal Prop As PropertyDescriptor) As String
        Dim pd As MyPropertyDescriptor = TryCast(Prop, MyPropertyDescriptor)
        If pd IsNot Nothing Then Return pd.GlobalizedName
        Dim a As ALTALIOAttribute = CType(Prop.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
        If a Is Nothing OrElse String.IsNullOrEmpty(a.Name) Then Return Prop.Name
        Return a.Name
    End Function

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return GlobalizedName
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Type
        Get
            Return mParent.ComponentType
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType() As Type
        Get
            Return mChild.PropertyType
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return mReadOnly OrElse mChild.IsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the parent property holds no object.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Dim o As Object = mParent.GetValue(component)
        If o Is Nothing Then Return Nothing
        Return mChild.GetValue(o)
    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        Dim o As Object = mParent.GetValue(component)
        If o Is Nothing Then Return
        mChild.SetValue(o, value)
        OnValueChanged(component, EventArgs.Empty)
    End Sub

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function
End Class
