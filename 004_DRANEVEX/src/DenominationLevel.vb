' Holds one money denomination's value, count and cash-level status, and reports changes through
' INotifyPropertyChanged so bound views can refresh. The properties are read-only, so changes go
' through the three Set methods, each of which stores the value and raises PropertyChanged with
' the matching property name.
Imports System.ComponentModel

Public Class DenominationLevel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler _
            Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The member order fixes the integer values, so Normal is 0 and is the status of a new
    ''' instance.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))> Public Enum StatusEnum
        Normal
        Empty
        Low
        High
        Full
        Fault
    End Enum

    Private mDenomination As Decimal
    Private mStatus As StatusEnum
    Private mCount As Integer

    Public ReadOnly Property Denomination As Decimal
        Get
            Return Me.mDenomination
        End Get
    End Property

    Public ReadOnly Property Status As StatusEnum
        Get
            Return Me.mStatus
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Me.mCount
        End Get
    End Property


    Public Sub SetStatus(ByVal value As StatusEnum)
        ' An unchanged value returns early, so setting the same status twice raises no event.
        If Me.mStatus = value Then
            Return
        End If
        Me.mStatus = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
    End Sub

    Public Sub SetCount(ByVal value As Integer)
        If Me.mCount = value Then
            Return
        End If
        Me.mCount = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
    End Sub

    Public Sub SetDenomination(ByVal value As Decimal)
        ' Decimal equality ignores trailing zeros, so setting 5.00 over 5 returns here and
        ' raises no event.
        If Me.mDenomination = value Then
            Return
        End If
        Me.mDenomination = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Denomination"))
    End Sub
End Class
