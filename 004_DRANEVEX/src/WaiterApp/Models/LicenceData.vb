' Holds the licence number, identity text and distributor contact details as plain properties,
' with no behaviour or validation of its own.
Namespace WaiterApp.Models
Public Class LicenceData
    Public Property MSN As String
    Public Property LicenceNo As Integer
    Public Property Name As String
    Public Property SubName As String
    Public Property SrvAndDbName As String
    Public Property DistributorName As String 'Support / issue link label
    Public Property DistributorEmail As String 'Support / issue link
    Public Property DistributorPhone As String 'Support / issue link
End Class
End Namespace
