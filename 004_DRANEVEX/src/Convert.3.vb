' Compares the running assembly's version and the database version against fixed threshold
' versions, and runs existence queries to find which kind of record still lacks an invoice,
' SelviFen or cash specification number. Both shared functions are independent, and each returns
' the first matching case it finds.
Partial Public Class Convert

    Shared Function VersionCheck() As VersionCheckEnum

        Dim arVersions() As Version = {New Version(2, 0, 0, 4), New Version(3, 0, 0, 0)}

        Dim dbVersion As Version = PELLANOR.Database.GetDbVersion

        For Each version As Version In arVersions

            If Reflection.Assembly.GetExecutingAssembly.GetName.Version >= version Then
                If dbVersion > New Version(0, 0, 0, 0) AndAlso dbVersion < version Then
                    Return VersionCheckEnum.MustConvertDatabase
                End If
            Else
                If dbVersion >= version Then
                    Return VersionCheckEnum.MustDownloadNewVersion
                End If
            End If
        Next

        Return VersionCheckEnum.OK

    End Function

    Shared Function CheckOpenSelviFens() As OpenSelviFens


        Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)

            Using cmd As New SqlClient.SqlCommand("select case when exists (select * from orders where ordertype=1 and (InvoiceNo is null or InvoiceNo=0)) then 1 else 0 end", cn)

                cn.Open()

                ' Checks run in this order over one open connection; if none finds a row, the
                ' function ends without Return and yields the enum's default value.
                If cmd.ExecuteScalar = 1 Then Return OpenSelviFens.Orders

                cmd.CommandText = "select case when exists (select * from cashwithdrawals where InvoiceNo is null or InvoiceNo=0) then 1 else 0 end"
                If cmd.ExecuteScalar = 1 Then Return OpenSelviFens.CashWithdrawals

                cmd.CommandText = "select case when exists (select * from deposits where SelviFenID is null) then 1 else 0 end"
                If cmd.ExecuteScalar = 1 Then Return OpenSelviFens.Deposits

                cmd.CommandText = "select case when exists (select * from SelviFens where CashSpecificationNo is null or CashSpecificationNo=0) then 1 else 0 end"
                If cmd.ExecuteScalar = 1 Then Return OpenSelviFens.Selvifens

            End Using

        End Using


    End Function

End Class
