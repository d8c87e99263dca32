' Decides whether the running program and the connected database have compatible versions, and
' finds which kind of takings record is still unsettled. VersionCheck walks a fixed list of
' threshold versions in order and compares both the executing assembly's version and the database
' version against each one. CheckOpenSelviFens reuses one command on one connection for up to
' four existence queries and stops at the first query that finds a row.
Imports System.Data.SqlClient
Imports PELLANOR.Database
Imports System.Reflection
Imports PELLANOR.DatabaseTablesEnums
Partial Public Class Convert
    Public Shared Event StatusChanged As StatusChangedEventHandler

    Public Shared Function VersionCheck() As VersionCheckEnum
        Dim AppVersionList() As Version = {New Version(2, 0, 0, 4), New Version(3, 0, 0, 0)}
        Dim dbVersion As Version = GetDbVersion()
        For Each appVersion As Version In AppVersionList
            If Assembly.GetExecutingAssembly().GetName().Version >= appVersion Then
                If dbVersion > New Version(0, 0, 0, 0) AndAlso dbVersion < appVersion Then
                    Return VersionCheckEnum.MustConvertDatabase
                End If
            Else
                If dbVersion >= appVersion Then
                    Return VersionCheckEnum.MustDownloadNewVersion
                End If
            End If
        Next
        Return VersionCheckEnum.OK
    End Function
    Public Shared Function CheckOpenSelviFens() As OpenSelviFens
        Using conn As New SqlConnection(CurrentDatabase)
            Using cmd As New SqlCommand("select case when exists (select * from orders where ordertype=1 and (InvoiceNo is null or InvoiceNo=0)) then 1 else 0 end", conn)
                conn.Open()
                ' The check order sets priority, so open orders are reported even when other kinds
                ' are also open.
                If cmd.ExecuteScalar() = 1 Then
                    Return OpenSelviFens.Orders
                Else
                    cmd.CommandText = "select case when exists (select * from cashwithdrawals where InvoiceNo is null or InvoiceNo=0) then 1 else 0 end"
                    If cmd.ExecuteScalar() = 1 Then
                        Return OpenSelviFens.CashWithdrawals
                    Else
                        cmd.CommandText = "select case when exists (select * from deposits where SelviFenID is null) then 1 else 0 end"
                        If cmd.ExecuteScalar() = 1 Then
                            Return OpenSelviFens.Deposits
                        Else
                            cmd.CommandText = "select case when exists (select * from SelviFens where CashSpecificationNo is null or CashSpecificationNo=0) then 1 else 0 end"
                            If cmd.ExecuteScalar() = 1 Then
                                ' If no query finds a row, the function ends without a Return and
                                ' yields the enum's default value.
                                Return OpenSelviFens.Selvifens

                            End If
                        End If
                    End If
                End If
            End Using
        End Using

    End Function

End Class
