' Merges several customer records into one chosen record. JoinCustomersInfo wraps each candidate
' customer and, whenever that customer's ID changes, queries the database to label it and to mark
' whether it must be kept. JoinCustomers holds the candidate list and the index of the one to
' keep. CanJoin checks the list and leaves the reason for a refusal in Status, and DoJoin calls
' CanJoin first. DoJoin then, in one transaction, repoints rows in many tables from the other
' customers to the kept one, deletes the other customer rows and commits.
Imports System.ComponentModel
Imports PELLANOR
Imports JSWC

Public Class JoinCustomers
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Candidates for the merge. DoJoin deletes every entry whose customer ID differs from the kept
    ''' entry's ID.
    ''' </summary>
    Public Property CustomersToJoin As New SmartList(Of JoinCustomersInfo)
    Private mIndexToKeep As Integer
    Public Property IndexToKeep As Integer
        Get
            Return mIndexToKeep
        End Get
        Set(value As Integer)
            mIndexToKeep = value
            ' A negative index means nothing is chosen. Raising PropertyChanged with an empty name
            ' tells bound views that all properties may have changed, so CanJoin and Status are
            ' read again.
            If Not mIndexToKeep < 0 Then
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(String.Empty))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Set only as a side effect of reading CanJoin; Status returns whatever the last read left
    ''' here.
    ''' </summary>
    Private mStatus As String

    Public ReadOnly Property CanJoin As Boolean
        Get

            ' The checks run in order and the first one that fails sets the message, so Status
            ' names only one problem at a time.
            If CustomersToJoin.Count < 2 Then
                mStatus = "Ingenting å slå sammen"
                Return False
            End If


            ' Only a negative index is rejected here; the index is not compared with the list
            ' length.
            If mIndexToKeep < 0 Then
                mStatus = "Kunde som skal beholdes er ikke valgt"
                Return False
            End If


            ' The kept entry is skipped, so a customer marked CannotRemove can still be the one
            ' kept. Example: with three entries, IndexToKeep 1 and entry 2 marked CannotRemove,
            ' the loop returns False at a=2.
            For a = 0 To CustomersToJoin.Count - 1
                If Not a = IndexToKeep Then
                    If CustomersToJoin(a).CannotRemove Then
                        mStatus = "Det finnes en kunde som ikke kan fjernes"
                        Return False
                    End If
                End If
            Next

            mStatus = String.Empty
            Return True

        End Get
    End Property

    ''' <summary>
    ''' Empty after CanJoin returns True, and Nothing until CanJoin has been read once.
    ''' </summary>
    Public ReadOnly Property Status As String
        Get
            Return mStatus
        End Get
    End Property


    ''' <summary>
    ''' Returns False without touching the database when CanJoin fails, and True only after the
    ''' commit.
    ''' </summary>
    Public Function DoJoin() As Boolean
        If Not CanJoin Then
            Return False
        End If

        Dim statusWindow As JSWC.Status
        ' The dialog may be Nothing, which is why every status update below is guarded.
        statusWindow = StatusDialog.GetStatusDialog("Starter sammenslåing...", Nothing)
        Dim KeepId As Integer = CustomersToJoin(IndexToKeep).Customer.ID
        ' IDs are gathered by value, so an entry with the same customer ID as the kept one is not
        ' deleted. Example: IDs 10, 20 and 30 with IndexToKeep 0 give KeepId 10 and MergIds "20"
        ' and "30".
        Dim MergIds As New List(Of String)
        For Each c In CustomersToJoin
            If Not c.Customer.ID = KeepId Then
                MergIds.Add(CStr(c.Customer.ID))
            End If
        Next
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
            cn.Open()
            ' Every statement below runs on this command, and so inside this one transaction. If
            ' an exception leaves the Using block before the commit, closing the connection rolls
            ' the uncommitted work back.
            cmd.Transaction = cn.BeginTransaction
            cmd.Parameters.AddWithValue("CustomerId", KeepId)
            Dim mergParameters As New List(Of String)
            ' One parameter per removed ID keeps the values out of the SQL text. Continuing the
            ' example, mergIdList becomes "@MergId0,@MergId1" and is spliced into every IN clause
            ' below. The parameters stay on cmd through all CommandText changes.
            For i = 0 To MergIds.Count - 1
                cmd.Parameters.AddWithValue("MergId" & i, MergIds(i))
                mergParameters.Add("@MergId" & i)
            Next
            Dim mergIdList As String = Join(mergParameters.ToArray, ",")

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer ALTALIO Link...")
            cmd.CommandText = "Update hqclients set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer rabatter...")
            cmd.CommandText = "Update customerdiscounts set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer momsregler...")
            cmd.CommandText = "Update vatrules set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer ordre...")
            ' The OUTPUT clause returns each changed order's ID with its row version before and
            ' after the update, and ObjectVerification.Update receives those three values for each
            ' order.
            cmd.CommandText = "Update orders set CustomerID=@CustomerId output inserted.OrderID, deleted.rowversion, inserted.RowVersion where CustomerID in (" & mergIdList & ")"
            ' The reader must be closed by End Using before the next statement can run on this
            ' connection.
            Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                While reader.Read
                    ObjectVerification.Update(ObjectVerification.ObjectType.Order, reader.GetInt32(0), CType(reader.GetValue(1), Byte()), CType(reader.GetValue(2), Byte()))
                End While
            End Using

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer ordre faktureres kunde...")
            ' Orders invoiced to a removed customer are repointed in a separate pass. An order
            ' matched by both passes is reported twice, the second time with the row version from
            ' the first pass as its old value.
            cmd.CommandText = "Update orders set InvoicedCustomerID=@CustomerId output inserted.OrderID, deleted.rowversion, inserted.RowVersion where InvoicedCustomerID in (" & mergIdList & ")"
            Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                While reader.Read
                    ObjectVerification.Update(ObjectVerification.ObjectType.Order, reader.GetInt32(0), CType(reader.GetValue(1), Byte()), CType(reader.GetValue(2), Byte()))
                End While
            End Using

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer innbetalinger...")
            cmd.CommandText = "Update deposits set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer gyldige varegruppe2...")
            cmd.CommandText = "Update validcustomerarticlegroup2s set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer ressurs allokeringer...")
            cmd.CommandText = "Update ResourceAllocations set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer webshop...")
            cmd.CommandText = "Update webshop set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer faktureres kunde...")
            ' Other customer rows that name a removed customer as their invoice customer now point
            ' at KeepId.
            cmd.CommandText = "Update customers set InvoiceCustomerID=@CustomerId where InvoiceCustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer kundeposter...")
            cmd.CommandText = "Update invoices set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer utskrevne purringer...")
            cmd.CommandText = "Update logreminders set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Oppdaterer utskrevne purringer...")
            cmd.CommandText = "Update logreminders set CustomerID=@CustomerId where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Sletter kunder...")
            ' Runs last, after every referencing table above has been moved to KeepId, so those
            ' rows no longer point at the IDs being deleted.
            cmd.CommandText = "Delete from customers where CustomerID in (" & mergIdList & ")"
            cmd.ExecuteNonQuery()

            If statusWindow IsNot Nothing Then statusWindow.DisplayText("Fullfører sammenslåing...")
            ' Nothing becomes visible to other connections until this commit, and the status
            ' window is closed only on this path.
            cmd.Transaction.Commit()
            cn.Close()
            If statusWindow IsNot Nothing Then statusWindow.Unload()
            Return True
        End Using
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

Public Class JoinCustomersInfo
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' WithEvents lets mCustomer_IdChanged run when the wrapped customer's ID is set.
    ''' </summary>
    Private WithEvents mCustomer As Customer

    <ALTALIO(PropertyType.Object, "", 100, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' Created on first access so callers can set an ID on it directly, and that ID change
            ' then triggers the checks.
            If mCustomer Is Nothing Then
                mCustomer = New Customer
            End If
            Return mCustomer
        End Get
    End Property

    Private mInfo As String

    <ALTALIO(PropertyType.Text, "", 150, "Info")>
    Public ReadOnly Property Info As String
        Get
            Return mInfo
        End Get
    End Property

    Private mDescription As String
    <ALTALIO(PropertyType.Text, "", 100, "Beskrivelse")>
    Public ReadOnly Property Description As String
        Get
            Return mDescription
        End Get
    End Property

    Private mCannotRemove As Boolean
    ''' <summary>
    ''' Only the deposit check below sets this to True. JoinCustomers.CanJoin refuses a merge when
    ''' any entry other than the kept one has it set.
    ''' </summary>
    <ALTALIO(PropertyType.Text, "", 100, "Må beholdes")>
    Public ReadOnly Property CannotRemove As Boolean
        Get
            Return mCannotRemove
        End Get
    End Property

    ''' <summary>
    ''' Runs four count queries for the new ID and turns them into Info, Description and
    ''' CannotRemove. CBool of each count is True for any nonzero count.
    ''' </summary>
    Private Sub mCustomer_IdChanged(sender As Object, e As IdChangedEventArgs) Handles mCustomer.IdChanged
        Dim countNotPostedInvoices As Boolean
        Dim countPostedInvoicesNotInAcctJournal As Boolean

        Dim countNotInvoiced As Boolean

        Dim countNotPostedDeposits As Boolean
        Using cn As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
            cn.Open()
            ' Counts type-2 orders that have an invoice number and an accounting journal number.
            cmd.CommandText = "Select count(orderid) from orders where customerid=@Customerid and ordertype=2 and invoiceno>0 and AccountingJournalNo>0"
            cmd.Parameters.AddWithValue("CustomerId", mCustomer.ID)
            countNotPostedInvoices = CBool(cmd.ExecuteScalar)

            ' Counts invoiced type-2 orders whose journal number is 0 or missing.
            cmd.CommandText = "Select count(orderid) from orders where customerid=@Customerid and ordertype=2 and invoiceno>0 and (AccountingJournalNo=0 or AccountingJournalNo is null)"
            countPostedInvoicesNotInAcctJournal = CBool(cmd.ExecuteScalar)

            ' Counts type-2 orders without an invoice number.
            cmd.CommandText = "Select count(orderid) from orders where customerid=@Customerid and ordertype=2 and (invoiceno=0 or invoiceno is null)"
            countNotInvoiced = CBool(cmd.ExecuteScalar)

            ' Counts deposits that have no day-takings row, or whose day-takings row has journal
            ' number 0 or none. The left join keeps deposits without a match so the null test can
            ' see them.
            cmd.CommandText = "Select count(DepositId) from Deposits left join SelviFens on Deposits.SelviFenID=Selvifens.SelvifenId" _
                & " where deposits.customerid=@Customerid and (deposits.SelviFenID is null or selvifens.AccountingJournalNo=0 or selvifens.AccountingJournalNo is null)"
            countNotPostedDeposits = CBool(cmd.ExecuteScalar)
            cn.Close()

            ' Reset so that an earlier True does not survive a change to a customer that passes.
            mCannotRemove = False

            ' Checked in priority order: deposits block removal; otherwise invoiced orders with a
            ' journal number give the first warning, invoiced orders without one the second, and
            ' uninvoiced orders the third. Only a customer with none of these gets a plain OK.
            ' Example: counts 0, 3, 5, 0 give the invoices-sent warning, because the second query
            ' is tested before the third.
            If countNotPostedDeposits Then
                mInfo = "Kan ikke fjernes - Har innbetalinger"
                mDescription = "Denne kunden har innbetalinger av faktura i kassa som ennå ikke er sendt over til regnskap. Send disse først."
                mCannotRemove = True
            ElseIf Not countNotPostedInvoices Then
                If Not countPostedInvoicesNotInAcctJournal Then
                    If countNotInvoiced Then
                        mInfo = "OK - Men kunden ordre liggende"
                        mDescription = "Dette kan bety at kunden kontakter dere angående feks et tilbud og oppgir kundenr som referanse. Dere vil da ikke finne kunden på dette nr"
                    Else
                        mInfo = "OK"
                        mDescription = String.Empty
                    End If
                Else
                    mInfo = "OK - Men fakturaer er sendt"
                    mDescription = "Dette betyr at transer blir sendt til regnskap på et nytt kundenr, og dersom kunden betaler fakturaen med kundenr som eneste referanse, vil det være vanskelig for regnskap å matche dette"
                End If
            Else
                mInfo = "OK - Men saldo i regnskap burde være 0"
                mDescription = "Hør med regnskapsfører om saldo er 0 før du velger å fjerne denne kunden. Regnskapsfører må også slå sammen kunder i sitt system"
            End If
        End Using

        ' The empty property name asks bound views to reread Info, Description and CannotRemove
        ' together.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(String.Empty))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
