' Merges several customer records into one. A caller fills CustomersToJoin and sets IndexToKeep to
' the entry that survives; CanJoin checks the request and leaves the reason for any refusal in
' Status. DoJoin re-checks CanJoin, collects the IDs of the other customers and, inside one
' database transaction, moves rows in related tables from those IDs to the kept ID. It reports
' each changed order's row versions to ObjectVerification and finally deletes the other customers,
' showing each step in a status dialog when one is available.
Imports PELLANOR
Imports System.Data.SqlClient
Imports GARSATOR

Public Class JoinCustomers
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Starting with an empty list lets CanJoin and DoJoin read Count without a null check;
    ''' IndexToKeep starts at 0, the first entry.
    ''' </summary>
    Public Sub New()
        CustomersToJoin = New PELLANOR.SmartList(Of JoinCustomersInfo)
    End Sub
    Private _CustomersToJoin As SmartList(Of JoinCustomersInfo)
    Public Property CustomersToJoin() As SmartList(Of JoinCustomersInfo)
        Get
            Return _CustomersToJoin
        End Get
        Set(ByVal value As SmartList(Of JoinCustomersInfo))
            _CustomersToJoin = value
        End Set
    End Property
    ''' <summary>
    ''' A negative value means no customer has been chosen to keep, which CanJoin refuses.
    ''' </summary>
    Private mIndexToKeep As Integer
    Public Property IndexToKeep() As Integer
        Get
            Return mIndexToKeep
        End Get
        Set(ByVal value As Integer)
            mIndexToKeep = value
            ' An empty property name tells binding clients that every property may have changed,
            ' so CanJoin and Status are read again; negative values raise nothing.
            If mIndexToKeep >= 0 Then
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(String.Empty))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reading this property also writes mStatus, so Status reports the first rule that failed, in
    ''' this order: fewer than two entries, no kept index, then a non-kept entry marked
    ''' CannotRemove. It is empty when every rule passes. Example: with three entries, IndexToKeep =
    ''' 1 and entry 0 marked CannotRemove, the result is False with the third message.
    ''' </summary>
    Public ReadOnly Property CanJoin() As Boolean
        Get
            If CustomersToJoin.Count < 2 Then
                mStatus = "Ingenting å slå sammen"
                Return False
            ElseIf mIndexToKeep < 0 Then
                mStatus = "Kunde som skal beholdes er ikke valgt"
                Return False
            Else
                For i As Integer = 0 To CustomersToJoin.Count - 1 Step 1
                    ' The kept entry is skipped, so it may itself be marked CannotRemove.
                    If i <> IndexToKeep AndAlso CustomersToJoin(i).CannotRemove Then
                        mStatus = "Det finnes en kunde som ikke kan fjernes"
                        Return False
                    End If
                Next i
                mStatus = String.Empty
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until CanJoin is first read.
    ''' </summary>
    Private mStatus As String

    Public ReadOnly Property Status() As String
        Get
            Return mStatus
        End Get
    End Property

    Public Function DoJoin() As Boolean
        ' Returns before any database work; Status then holds the reason.
        If Not CanJoin Then Return False

        ' May return Nothing, which is why every later DisplayText and Unload call is guarded.
        Dim showStatus As GARSATOR.Status = StatusDialog.GetStatusDialog("Starter sammenslåing...", Nothing)

        ' Removal is decided by customer ID, not by index, so any other entry carrying the kept
        ' customer's ID is left out of the removal list.
        Dim customerId As Integer = CustomersToJoin(IndexToKeep).Customer.ID
        Dim remove As New List(Of String)
        For Each c As JoinCustomersInfo In CustomersToJoin
            If c.Customer.ID <> customerId Then
                ' IDs become strings so Join can build the comma list used in every IN clause; IDs
                ' 12 and 40 give 12,40.
                remove.Add(CStr(c.Customer.ID))
            End If
        Next c

        Using conn As New SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlCommand = conn.CreateCommand
            conn.Open()
            ' Every statement below shares this transaction, and nothing is committed until the
            ' final commit, so an exception part way through leaves all changes uncommitted.
            cmd.Transaction = conn.BeginTransaction
            ' The kept ID is added once as a parameter and reused by every command below, since
            ' the same command object gets a new CommandText each time.
            cmd.Parameters.AddWithValue("CustomerId", customerId)

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer ALTALIO Link...")
            cmd.CommandText = "Update hqclients set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer rabatter...")
            cmd.CommandText = "Update customerdiscounts set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer momsregler...")
            cmd.CommandText = "Update vatrules set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer ordre...")
            ' The OUTPUT clause returns each updated order's ID with its row version before and
            ' after the update. The reader is closed by its Using block before the next command
            ' runs on this connection.
            cmd.CommandText = "Update orders set CustomerID=@CustomerId output inserted.OrderID, deleted.rowversion, inserted.RowVersion where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            Using reader As SqlDataReader = cmd.ExecuteReader
                While reader.Read
                    Dim id As Integer = reader.GetInt32(0)
                    ' Columns 1 and 2 are cast straight to Byte arrays, matching the two
                    ' row-version columns in the OUTPUT clause.
                    ObjectVerification.Update(ObjectVerification.ObjectType.Order, id, DirectCast(reader.GetValue(1), Byte()), DirectCast(reader.GetValue(2), Byte()))
                End While
            End Using

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer ordre faktureres kunde...")
            ' Orders are updated a second time because they also refer to a customer through
            ' InvoicedCustomerID, and those changed rows need their versions reported too.
            cmd.CommandText = "Update orders set InvoicedCustomerID=@CustomerId output inserted.OrderID, deleted.rowversion, inserted.RowVersion where InvoicedCustomerID in (" & Join(remove.ToArray, ",") & ")"
            Using reader As SqlDataReader = cmd.ExecuteReader
                While reader.Read
                    Dim id As Integer = reader.GetInt32(0)
                    ObjectVerification.Update(ObjectVerification.ObjectType.Order, id, DirectCast(reader.GetValue(1), Byte()), DirectCast(reader.GetValue(2), Byte()))
                End While
            End Using

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer innbetalinger...")
            cmd.CommandText = "Update deposits set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer gyldige varegruppe2...")
            cmd.CommandText = "Update validcustomerarticlegroup2s set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer ressurs allokeringer...")
            cmd.CommandText = "Update ResourceAllocations set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer webshop...")
            cmd.CommandText = "Update webshop set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer faktureres kunde...")
            ' Customers whose invoice customer is one of the removed ones are pointed at the kept
            ' customer instead.
            cmd.CommandText = "Update customers set InvoiceCustomerID=@CustomerId where InvoiceCustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer kundeposter...")
            cmd.CommandText = "Update invoices set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer utskrevne purringer...")
            cmd.CommandText = "Update logreminders set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Oppdaterer utskrevne purringer...")
            cmd.CommandText = "Update logreminders set CustomerID=@CustomerId where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Sletter kunder...")
            ' Runs last, after every reference updated above has been moved to the kept ID.
            cmd.CommandText = "Delete from customers where CustomerID in (" & Join(remove.ToArray, ",") & ")"
            cmd.ExecuteNonQuery()

            If showStatus IsNot Nothing Then showStatus.DisplayText("Fullfører sammenslåing...")
            ' Commits all the updates and the delete together as one unit.
            cmd.Transaction.Commit()
            conn.Close()

            If showStatus IsNot Nothing Then showStatus.Unload()
            ' Reached only after the commit, so True means the merge has been stored.
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Raised only by the IndexToKeep setter; CanJoin and Status have no change notification of
    ''' their own.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
