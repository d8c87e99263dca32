''' <summary>
''' An ALTALIOAttribute whose format the user may override per member (DRANEVEX.CustomFormats keeps
''' the override in the database and sets it here); OverriddenFormat is empty when not overridden.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class OverridableFormatAttribute
    Inherits ALTALIOAttribute

    Public Sub New(Optional ByVal PropertyType As PropertyType = PropertyType.Native, Optional ByVal Format As String = "", Optional ByVal Width As Integer = 100, Optional ByVal Name As String = "")
        MyBase.New(PropertyType, Format, Width, Name, False, False)
    End Sub

    Public Property OverriddenFormat As String
End Class
