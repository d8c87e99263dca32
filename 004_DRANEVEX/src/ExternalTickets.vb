' Holds data for an outside ticket system in two nested types. Show is a plain record of one
' event: its name, start time, total and available ticket counts, and an id. Its ToString gives a
' one-line summary with the available count before the total. Discount keeps a fixed id, name and
' discount value given at construction. Its Count is the only value that can change, and it raises
' PropertyChanged only when the value really differs.
Imports System.ComponentModel
Imports PELLANOR

''' <summary>
''' Denne klasse kan i øjeblikket kun håndtere revy. Hvis der kommer flere arrangementer med, skal denne klasse laves om.
''' </summary>
Public Class ExternalTickets

    ''' <summary>
    ''' Kan ikke returnere arrangementer
    ''' </summary>
    <ALTALIOClass("Name,StartTime,NumberOfAvailableTickets,NumberOfTickets", "Name", "Arrangement", "Arrangement")> _
    Public Class Show
        ''' <summary>
        ''' The total ticket count comes before the available count in the parameter list, which is
        ''' the reverse of the order in the ALTALIOClass column string.
        ''' </summary>
        Public Sub New(Name As String, Starttime As Date, NumberOfTickets As Integer, NumberOfAvailableTickets As Integer, ShowId As Integer)
            Me.Name = Name
            Me.StartTime = Starttime
            Me.NumberOfTickets = NumberOfTickets
            Me.NumberOfAvailableTickets = NumberOfAvailableTickets
            Me.ShowId = ShowId
        End Sub

        <ALTALIOAttribute(PropertyType.String, "", 200, "Navn")> _
        Public Property Name As String

        <ALTALIOAttribute(PropertyType.String, "d.M.yyyy kl. HH:mm", 110, "Tidspunkt")> _
        Public Property StartTime As Date

        <ALTALIOAttribute(PropertyType.String, "", 70, "Billetter")> _
        Public Property NumberOfTickets As Integer

        <ALTALIOAttribute(PropertyType.String, "", 70, "Ledig")> _
        Public Property NumberOfAvailableTickets As Integer

        ''' <summary>
        ''' ShowId is the only property here without a ALTALIOAttribute.
        ''' </summary>
        Public Property ShowId As Integer
        Public Overrides Function ToString() As String
            ' For example, 40 available out of 120 tickets ends the text with "(40/120)". The date
            ' part uses no leading zeros for day or month.
            Return Name & " - " & StartTime.ToString("d.M.yyyy kl. HH:mm") & " (" & NumberOfAvailableTickets & "/" & NumberOfTickets & ")"
        End Function
    End Class
    ''' <summary>
    ''' Id, Name and the value behind nj are set only by the constructor, so only Count can change
    ''' after creation.
    ''' </summary>
    Public Class Discount
        Implements INotifyPropertyChanged
        Dim mId As Integer
        Dim mName As String
        Dim mDiscount As Decimal
        ''' <summary>
        ''' The constructor never sets this field, so every new Discount starts with a count of 0.
        ''' </summary>
        Dim mCount As Integer
        Public Sub New(Id As Integer, Name As String, Discount As Decimal)
            mDiscount = Discount
            mName = Name
            mId = Id
        End Sub


        ''' <summary>
        ''' Returns the discount value passed to the constructor, unchanged.
        ''' </summary>
        Public ReadOnly Property nj() As Decimal
            Get
                Return mDiscount
            End Get
        End Property

        Public ReadOnly Property Id As Integer
            Get
                Return mId
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public Property Count As Integer
            Set(value As Integer)
                ' Assigning the current value again, for example 2 when Count is already 2, raises
                ' no event.
                If Not value = mCount Then
                    mCount = value
                    ' The event fires after the field is updated, so a handler that reads Count
                    ' sees the new value.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
                End If
            End Set
            Get
                Return mCount
            End Get
        End Property

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Class
