Public Class SetupMobilePayment

    ''' <summary>
    ''' Zero means no row has been loaded or saved yet. Save uses this to choose between insert and
    ''' update, and after an insert it holds the identity the database returned.
    ''' </summary>
    Private mId As Integer
    ''' <summary>
    ''' These shared copies are process-wide and change only through UpdateSharedProperties. Edits
    ''' to an instance's properties stay invisible to the shared getters until that instance calls
    ''' Refresh or Save.
    ''' </summary>
    Private Shared mVippsClientId As String
    Private Shared mVippsClientSecret As String
    Private Shared mVippsSubscriptionKey As String
    Private Shared mVippsMerchantSerialNumber As String
    Private Shared mAskMobileNumber As Boolean


    Public Property VippsClientId As String
    Public Property VippsClientSecret As String
    Public Property VippsSubscriptionKey As String
    Public Property VippsMerchantSerialNumber As String
    Public Property AskMobileNumber As Boolean

    Public Shared Function GetVippsClientId() As String
        Return mVippsClientId
    End Function

    Public Shared Function GetVippsClientSecret() As String
        Return mVippsClientSecret
    End Function

    Public Shared Function GetVippsSubscriptionKey() As String
        Return mVippsSubscriptionKey
    End Function

    Public Shared Function GetVippsMerchantSerialNumber() As String
        Return mVippsMerchantSerialNumber
    End Function

    Public Shared Function GetAskMobileNumber() As Boolean
        Return mAskMobileNumber
    End Function

    ''' <summary>
    ''' Activity depends only on the shared merchant serial number. Nothing, empty or whitespace
    ''' such as " " gives False, so it also reads False before any instance has refreshed.
    ''' </summary>
    Public Shared Function IsActive() As Boolean
        Return Not String.IsNullOrWhiteSpace(mVippsMerchantSerialNumber)
    End Function

    ''' <summary>
    ''' Resetting mId to zero makes the next Save insert a new row rather than update one.
    ''' </summary>
    Private Sub Clear()
        mId = 0
        VippsClientId = String.Empty
        VippsClientSecret = String.Empty
        VippsSubscriptionKey = String.Empty
        VippsMerchantSerialNumber = String.Empty
        AskMobileNumber = False
    End Sub

    Private Sub UpdateSharedProperties()
        mVippsClientId = VippsClientId
        mVippsClientSecret = VippsClientSecret
        mVippsSubscriptionKey = VippsSubscriptionKey
        mVippsMerchantSerialNumber = VippsMerchantSerialNumber
        mAskMobileNumber = AskMobileNumber
    End Sub

    Public Sub New()
        Refresh()
    End Sub

    ''' <summary>
    ''' Only the first row the query returns is used. An empty table clears the instance instead.
    ''' The selected columns must not be database NULL, because GetString and GetBoolean throw on
    ''' DBNull.
    ''' </summary>
    Public Sub Refresh()
        Using SQLConnection = New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using SQLCommand = New SqlClient.SqlCommand("select SetupMobilePaymentId, VippsClientId, VippsClientSecret, VippsSubscriptionKey, VippsMerchantSerialNumber, AskMobileNumber As Boolean from SetupMobilePayment", SQLConnection)
                SQLConnection.Open()
                Using SQLDataReader As SqlClient.SqlDataReader = SQLCommand.ExecuteReader()
                    If SQLDataReader.Read Then
                        mId = SQLDataReader.GetInt32(0)
                        VippsClientId = SQLDataReader.GetString(1)
                        VippsClientSecret = SQLDataReader.GetString(2)
                        VippsSubscriptionKey = SQLDataReader.GetString(3)
                        VippsMerchantSerialNumber = SQLDataReader.GetString(4)
                        AskMobileNumber = SQLDataReader.GetBoolean(5)
                    Else
                        Clear()
                    End If
                End Using
            End Using
        End Using
        ' Publishing happens after the reader and connection are disposed, and it runs for both
        ' the found-row and empty-table paths. A failed query throws before this line and leaves
        ' the shared values as they were.
        UpdateSharedProperties()
    End Sub

    Public Sub Save()
        Using SQLConnection = New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Both the insert and the update use these five parameters, so they are added before
            ' the statement text is chosen.
            Using SQLCommand = New SqlClient.SqlCommand(String.Empty, SQLConnection)
                SQLCommand.Parameters.Add("VippsClientId", SqlDbType.VarChar).Value = VippsClientId
                SQLCommand.Parameters.Add("VippsClientSecret", SqlDbType.VarChar).Value = VippsClientSecret
                SQLCommand.Parameters.Add("VippsSubscriptionKey", SqlDbType.VarChar).Value = VippsSubscriptionKey
                SQLCommand.Parameters.Add("VippsMerchantSerialNumber", SqlDbType.VarChar).Value = VippsMerchantSerialNumber
                SQLCommand.Parameters.Add("AskMobileNumber", SqlDbType.Bit).Value = AskMobileNumber
                SQLConnection.Open()
                If mId = 0 Then
                    SQLCommand.CommandText = "Insert into SetupMobilePayment (VippsClientId, VippsClientSecret, VippsSubscriptionKey, VippsMerchantSerialNumber, AskMobileNumber) output inserted.SetupMobilePaymentId values (@VippsClientId, @VippsClientSecret, @VippsSubscriptionKey, @VippsMerchantSerialNumber, @AskMobileNumber)"
                    ' The output clause makes ExecuteScalar return the new SetupMobilePaymentId.
                    ' Storing it turns later Saves on this instance into updates instead of
                    ' duplicate inserts.
                    mId = CInt(SQLCommand.ExecuteScalar)
                Else
                    ' Only the update needs the id parameter, so it is added inside this branch.
                    SQLCommand.Parameters.Add("SetupMobilePaymentId", SqlDbType.VarChar).Value = mId
                    SQLCommand.CommandText = "Update SetupMobilePayment set VippsClientId=@VippsClientId, VippsClientSecret=@VippsClientSecret, VippsSubscriptionKey=@VippsSubscriptionKey, VippsMerchantSerialNumber=@VippsMerchantSerialNumber, AskMobileNumber=@AskMobileNumber where SetupMobilePaymentId=@SetupMobilePaymentId"
                    SQLCommand.ExecuteNonQuery()
                End If
            End Using
        End Using
        ' The shared values change only after the database write completes. If the insert or
        ' update throws, the shared getters keep their earlier values.
        UpdateSharedProperties()
    End Sub

End Class
