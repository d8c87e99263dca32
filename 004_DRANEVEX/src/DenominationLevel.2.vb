''' <summary>
''' Holds one denomination's face value, status and count behind read-only properties. Each value
''' changes only through its Set method, which raises PropertyChanged with the matching property
''' name when the new value differs, so bound views refresh only on real changes.
''' </summary>
Public Class DenominationLevel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private mDenomination As Decimal
    Private mStatus As StatusEnum
    Private mCount As Integer

    ''' <summary>
    ''' LocalizedEnumConverter is attached to the enum, so anything that uses the type converter
    ''' converts Status values through it.
    ''' </summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(LocalizedEnumConverter))>
    Public Enum StatusEnum
        Normal
        Empty
        Low
        High
        Full
        Fault
    End Enum

    Public ReadOnly Property Denomination As Decimal
        Get
            Return mDenomination
        End Get
    End Property
    Public ReadOnly Property Status As StatusEnum
        Get
            Return mStatus
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return mCount
        End Get
    End Property

    Public Sub SetStatus(value As StatusEnum)
        ' Setting the current value again raises nothing, and SetCount and SetDenomination use the
        ' same guard.
        If Me.mStatus <> value Then
            Me.mStatus = value
            ' The name passed here must match the property exactly, or listeners bound to Status
            ' miss the change.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Status"))
        End If
    End Sub
    Public Sub SetCount(value As Integer)
        If Me.mCount <> value Then
            Me.mCount = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Count"))
        End If
    End Sub
    Public Sub SetDenomination(value As Decimal)
        If Me.mDenomination <> value Then
            Me.mDenomination = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Denomination"))
        End If
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
