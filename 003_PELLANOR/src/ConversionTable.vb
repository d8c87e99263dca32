''' <summary>
''' Holds a name and a string-to-string dictionary. The db property creates the dictionary the first
''' time it is read, so callers never get Nothing from it. Self returns the instance itself.
''' </summary>
Public Class ConversionTable
    Private mName As String
    Private mConversionTable As Dictionary(Of String, String)

    Public ReadOnly Property Self() As ConversionTable
        Get
            Return Me
        End Get
    End Property

    Public Property Name() As String
        Get
            Return Me.mName
        End Get
        Set(ByVal value As String)
            Me.mName = value
        End Set
    End Property

    Public ReadOnly Property db() As Dictionary(Of String, String)
        Get
            If mConversionTable Is Nothing Then
                mConversionTable = New Dictionary(Of String, String)
            End If
            Return mConversionTable
        End Get
    End Property


End Class
