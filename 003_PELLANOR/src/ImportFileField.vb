''' <summary>
''' Pairs a column name from an import file with its field number. Both values come from the
''' constructor and can be changed later through the two properties.
''' </summary>
Public Class ImportFileField
    Private mName As String
    Private mFieldNo As Integer

    Public Sub New(ByVal Name As String, ByVal FieldNo As Integer)
        mName = Name
        mFieldNo = FieldNo

    End Sub
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property FieldNo() As Integer
        Get
            Return mFieldNo
        End Get
        Set(ByVal Value As Integer)
            mFieldNo = Value
        End Set
    End Property
End Class
