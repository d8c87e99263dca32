''' <summary>
''' Warning exception that carries, alongside its message, a list of separate error texts supplied
''' by the caller and returned unchanged by ErrorList.
''' </summary>
Public Class ExceptionList
    Inherits System.ComponentModel.WarningException

#Region "Properties"
    Private mErrorList As List(Of String)

#End Region

#Region "Constructors"

    Public Sub New(ByVal Message As String, ByVal ErrorList As List(Of String))
        MyBase.New(Message)
        mErrorList = ErrorList
    End Sub


    Public ReadOnly Property ErrorList() As List(Of String)
        Get
            Return mErrorList
        End Get
    End Property


#End Region
End Class
