' Exercises PELLANOR's Database helpers and the ObjectBase save and load cycle against the SQL
' Server named by the environment. The shared constructor creates the TestItems table once.
' TestItem shows the pattern the business classes follow: insert with OUTPUT to get the identity
' and rowversion back, and update only while the stored rowversion still matches. The tests cover
' loading back, refusing a stale copy, rollback, duplicate keys, a refused connection and row
' locks. Names get a random suffix, so rows left by earlier runs do not clash with the unique Name
' column.
Imports System.Data
Imports System.Data.SqlClient
Imports PELLANOR
Imports Xunit

''' <summary>
''' PELLANOR's Database and ObjectBase over the SQL Server stand-in (start it first with
''' bash stubs/TdsServer/start.sh). The server comes from TDS_SERVER, TDS_DATABASE, TDS_USER and
''' TDS_PASSWORD, by default this machine and start.sh's database and login.
''' </summary>
Public Class DatabaseTests
    Private Shared Function Setting(name As String, fallBack As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallBack, value)
    End Function

    Private Shared ReadOnly ConnectionString As String = "Server=" & Setting("TDS_SERVER", "127.0.0.1") & ";Database=" & Setting("TDS_DATABASE", "ALTALIO") &
        ";User=" & Setting("TDS_USER", "sa") & ";Password=" & Setting("TDS_PASSWORD", "TdsStub.1")

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used. The table is created only if
    ''' it is missing, and rows from earlier runs are left in place.
    ''' </summary>
    Shared Sub New()
        Database.CurrentDatabase = ConnectionString
        Database.ExecuteScalar("if not exists (select * from information_schema.tables where table_name='TestItems') " &
            "create table TestItems (TestItemID int identity(1,1) primary key, Name nvarchar(50) not null unique, Amount money null, Created datetime null, RowVersion rowversion)")
    End Sub

    ''' <summary>
    ''' CurrentDatabase is shared with other test classes, so each instance sets it again.
    ''' </summary>
    Public Sub New()
        Database.CurrentDatabase = ConnectionString
    End Sub

    ''' <summary>A data object as the business classes write them: output inserted on insert, RowVersion checked on update.</summary>
    Private Class TestItem
        Inherits ObjectBase
        Public Name As String
        Public Amount As Decimal
        Public Created As Date

        Public Sub New()
            Init()
        End Sub

        Protected Overrides Sub InitMe()
            mSqlId = "TestItemID"
        End Sub

        Protected Overrides Sub ClearMe()
            Name = Nothing
            Amount = 0
        End Sub

        Protected Overrides Sub DeleteMe()
        End Sub

        ''' <summary>
        ''' The reader is opened with CommandBehavior.CloseConnection, so closing it also closes
        ''' SqlCon. The result tells whether the filter matched a row, and fields are set only when
        ''' it did.
        ''' </summary>
        Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, filter As String, closeReader As Boolean) As Boolean
            SqlCon.Open()
            Using cmd As New SqlCommand("Select TestItemID, Name, Amount, Created, RowVersion from TestItems where " & filter, SqlCon)
                SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            End Using
            Dim found = SqlReader.Read()
            If found Then
                mID = SqlReader.GetInt32(0)
                Name = SqlReader.GetString(1)
                Amount = SqlReader.GetDecimal(2)
                Created = SqlReader.GetDateTime(3)
                ' The rowversion is kept as read and sent back unchanged in the update's WHERE
                ' clause.
                mRowVersion = SqlReader(4)
            End If
            SqlReader.Close()
            Return found
        End Function

        ''' <summary>
        ''' mID = 0 marks a new row. The insert returns the new identity and rowversion through
        ''' OUTPUT. Otherwise the update changes the row only if its rowversion still equals
        ''' mRowVersion, and returns the new one.
        ''' </summary>
        Protected Overrides Sub SaveMe()
            SqlCon.Open()
            Try
                Dim cmd = SqlCon.CreateCommand()
                cmd.Parameters.AddWithValue("Name", Name)
                cmd.Parameters.Add("Amount", SqlDbType.Money).Value = Amount
                If mID = 0 Then
                    cmd.CommandText = "Insert into TestItems (Name, Amount, Created) output inserted.TestItemID, inserted.RowVersion values (@Name, @Amount, getdate())"
                    Using r = cmd.ExecuteReader()
                        r.Read()
                        mID = r.GetInt32(0)
                        mRowVersion = r(1)
                    End Using
                Else
                    cmd.Parameters.AddWithValue("ID", mID)
                    cmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                    cmd.CommandText = "Update TestItems set Name=@Name, Amount=@Amount output inserted.RowVersion where TestItemID=@ID and RowVersion=@RowVersion"
                    ' When another save has changed the row since it was loaded, the WHERE clause
                    ' matches no row and ExecuteScalar returns Nothing. For example, stale holds
                    ' the version read before loaded.Save, so its update finds nothing and throws.
                    mRowVersion = cmd.ExecuteScalar()
                    If mRowVersion Is Nothing Then Throw New DBConcurrencyException("Changed by another user")
                End If
            Finally
                ' The connection is closed even when the insert fails, for example on a duplicate
                ' Name.
                SqlCon.Close()
            End Try
        End Sub
    End Class

    Private Shared Function NewName() As String
        ' Twelve hex characters from a new GUID keep names unique across runs, which the unique
        ' Name column requires.
        Return "Item " & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    <Fact>
    Public Sub SavedObjectLoadsBackAndStaleCopyIsRefused()
        Dim item As New TestItem With {.Name = NewName(), .Amount = 12.5D}
        item.Save()
        Assert.True(item.ID > 0)

        ' Setting ID in the initializer is expected to load the row, and the assertions below
        ' depend on that.
        Dim loaded As New TestItem With {.ID = item.ID}
        Assert.Equal(item.Name, loaded.Name)
        Assert.Equal(12.5D, loaded.Amount)
        Assert.InRange(loaded.Created, Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))

        ' Loaded before loaded.Save, so this copy keeps the old rowversion.
        Dim stale As New TestItem With {.ID = item.ID}
        loaded.Amount = 20D
        loaded.Save()
        stale.Amount = 30D
        Assert.Throws(Of DBConcurrencyException)(Sub() stale.Save())
        ' A fresh load shows the first save's 20, not the refused 30.
        Assert.Equal(20D, New TestItem With {.ID = item.ID}.Amount)
    End Sub

    <Fact>
    Public Sub DatabaseQueriesReturnRows()
        Dim name = NewName()
        Dim item As New TestItem With {.Name = name, .Amount = 3D}
        item.Save()
        ' Ordering by identity descending picks the newest row with Amount 3, which is the one
        ' just saved.
        Assert.Equal(name, Database.ExecuteScalar("select top 1 Name from TestItems where Amount=3 order by TestItemID desc"))
        ' Count is 1 because Name is unique.
        Assert.Equal(1, Database.ExecuteScalar("select count(*) from TestItems where Name='" & name & "'"))
        Assert.EndsWith(Setting("TDS_DATABASE", "ALTALIO").ToLowerInvariant(), Database.GetServerAndDbName().ToLowerInvariant())
        Assert.InRange(Database.GetDateTime(), Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub RolledBackInsertIsGone()
        Dim id As Integer
        Using con As New SqlConnection(Database.CurrentDatabase)
            con.Open()
            Dim tx = con.BeginTransaction()
            ' scope_identity returns a decimal, hence the CInt. The rollback removes the row, but
            ' the identity value is still used up, so id is greater than 0.
            Using cmd As New SqlCommand("Insert into TestItems (Name) values (@Name); select scope_identity()", con, tx)
                cmd.Parameters.AddWithValue("Name", NewName())
                id = CInt(cmd.ExecuteScalar())
            End Using
            tx.Rollback()
        End Using
        Assert.True(id > 0)
        ' Loading an ID with no row is expected to leave ID at 0.
        Assert.Equal(0, New TestItem With {.ID = id}.ID)
    End Sub

    <Fact>
    Public Sub DuplicateKeyAndRefusedConnectionAreReported()
        Dim name = NewName()
        Dim first As New TestItem With {.Name = name}
        first.Save()
        Dim twin As New TestItem With {.Name = name}
        Dim ex = Assert.Throws(Of SqlException)(Sub() twin.Save())
        ' 2627 is SQL Server's error for a violated PRIMARY KEY or UNIQUE constraint. ID stays 0
        ' because mID is set only after the insert returns a row.
        Assert.Equal(2627, ex.Number)
        Assert.Equal(0, twin.ID)
        ' ",1" points at port 1 on the server, where no database is expected to answer. The check
        ' must return False rather than throw.
        Assert.False(Database.CheckConnectionString("Server=" & Setting("TDS_SERVER", "127.0.0.1") & ",1;Database=x;User=sa;Password=x", 2))
    End Sub
    <Fact>
    Public Sub LockKeepsOthersOutUntilReleased()
        ' A random ID avoids colliding with a lock that another run still holds on the same module
        ' ID.
        Dim id = New Random().Next(1, Integer.MaxValue)
        Dim first As New Lock(LockObjectType.Module, id, "Kasse 1", 60)
        Dim second As New Lock(LockObjectType.Module, id, "Kasse 2", 60)
        Assert.Equal(LockResult.OK, first.Lock())
        ' While the first lock holds, the second gets AllreadyLocked, is told the holder's text
        ' and does not count itself as locked.
        Assert.Equal(LockResult.AllreadyLocked, second.Lock())
        Assert.Equal("Kasse 1", second.LockingInfo)
        Assert.False(second.IsLocked)
        Assert.True(first.Release())
        Assert.Equal(LockResult.OK, second.Lock())
        ' Dispose is expected to release the lock.
        second.Dispose()
        Assert.False(second.IsLocked)
    End Sub
End Class
