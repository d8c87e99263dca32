' Holds licence details: a licence number, MSN, names, a server-and-database name, and the
' distributor's name, email and phone.
Namespace WaiterApp.Models
Public Class LicenceData
    Public Property MSN As String
    Public Property LicenceNo As Integer
    Public Property Name As String
    Public Property SubName As String
    Public Property SrvAndDbName As String
    Public Property DistributorName As String
    Public Property DistributorEmail As String
    Public Property DistributorPhone As String
End Class
End Namespace
