' Persists one line in SelviFenLines through the PELLANOR.ObjectBase hooks, holding a parent
' reference or parent ID, a BBSID and an amount. Name, Account and ITUCard load an ITUCard by
' BBSID on first use and keep it; a BBSID change or a fetch refreshes that cached card. fill lets
' a caller read all lines of one parent from a single reader, one row per call.
Imports System.ComponentModel

''' <summary>
''' A settlement line of a day's takings. It belongs to a SelviFen and names its card terminal by
''' BBSID.
''' </summary>
<PELLANOR.ALTALIOClass("BBSID,Name,Amount", "BBSID")> _
Public Class SelviFenLine
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild

    ''' <summary>
    ''' Cached card, created by whichever of Name, Account or ITUCard is read first; Nothing until
    ''' then.
    ''' </summary>
    Private mItuCard As ITUCard
    Private mParent As SelviFen
    ''' <summary>
    ''' Parent key read from the row; SaveMe passes it, together with mParent, to IsNullIDDB for the
    ''' SelviFenID column.
    ''' </summary>
    Private mParentID As Integer

    Private mBBSID As Integer
    Private mAmount As Decimal

    Private mError As String

#Region " Constructors "

    Public Sub New()

        MyBase.Init()

    End Sub

    ''' <summary>
    ''' Keeps the parent object, which satisfies ValidateMe's parent rule and is handed to
    ''' IsNullIDDB in SaveMe.
    ''' </summary>
    Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
        MyBase.New()

        Me.mParent = Parent
        MyBase.Init()

    End Sub

#End Region


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, , 100, "BBSID")> _
    Public Property BBSID() As Integer
        Get
            Return Me.mBBSID
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(Me.mBBSID, Value) Then
                ' Only a card that is already loaded is refetched. Otherwise the next read of
                ' Name, Account or ITUCard loads the card for the new BBSID.
                If Not mItuCard Is Nothing Then
                    mItuCard.Fetch("BBSID=" & mBBSID)
                End If
                Me.OnPropertyChange("BBSID")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "n", 70, "Beløp")> _
    Public Property Amount() As Decimal
        Get
            Return Me.mAmount
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(Me.mAmount, Value) Then
                Me.OnPropertyChange("Amount")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Reads Name from the cached card; Name, Account and ITUCard share the same lazy load by
    ''' BBSID.
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, , 100, "Name")> _
    Public ReadOnly Property Name() As String
        Get
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If
            Return Me.mItuCard.Name
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, , 100, "Konto")> _
    Public ReadOnly Property Account() As String
        Get
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If
            Return Me.mItuCard.Account
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Reference, , 100, "Bankkort")> _
    Public ReadOnly Property ITUCard() As ITUCard
        Get
            If mItuCard Is Nothing Then
                mItuCard = New ITUCard
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If
            Return Me.mItuCard
        End Get
    End Property


    Protected Overrides Sub ClearMe()

        mAmount = 0
        mBBSID = 0

    End Sub

    Protected Overrides Sub DeleteMe()

        If Me.SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("SelviFenLineID", Me.mID)
        cmd.CommandText = "Delete from SelviFenLines where SelviFenLineID=@SelviFenLineID"

        Try
            cmd.ExecuteNonQuery()
        Catch sqlEx As SqlClient.SqlException
            Select Case sqlEx.Number
                Case 547
                    ' The message names the line by its card Name, which loads the card if it was
                    ' not loaded yet. Other SQL errors are rethrown, and Finally closes the
                    ' connection in every case.
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, PELLANOR.Database.GetTableNameFromError(sqlEx.Message)))
                Case Else
                    Throw
            End Select
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand

            cmd.CommandText = _
                "Select SelviFenLineID, " & _
                "SelviFenID, " & _
                "BBSID, " & _
                "Amount from SelviFenLines"

            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If Me.SqlCon.State = ConnectionState.Closed Then
                Me.SqlCon.Open()
            End If

            ' CloseConnection makes closing the reader close SqlCon as well.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' When fill passes in a reader, this reads the next line of the same parent.
        If SqlReader.Read Then


            Me.mID = SqlReader.Item(0)
            Me.mParentID = IsNull(SqlReader.Item(1), 0)
            Me.mBBSID = IsNull(SqlReader.Item(2), 0)
            Me.mAmount = IsNull(SqlReader.Item(3), 0)

            ' fill passes False, so the reader stays open for the following call.
            If CloseReader Then
                SqlReader.Close()
            End If


            ' Refreshes a loaded card so Name and Account match the BBSID just read.
            If Not mItuCard Is Nothing Then
                mItuCard.Fetch("BBSID=" & mBBSID)
            End If

            Me.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.PersistentObject)
            Me.SetIsChanged(False)
            Me.OnPropertyChange(String.Empty)

            Return True
        Else
            ' Once the rows run out the reader is closed here, which ends a fill loop.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()

        mSqlId = "SelviFenLineID"

    End Sub

    Protected Overrides Sub SaveMe()

        ' mError is set only by ValidateMe, so the message shows that method's last result.
        If Not Me.IsValid Then
            Throw New WarningException("Oppgjørslinjen er ikke gyldig" & vbNewLine & mError)
        End If

        Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
        cmd.Parameters.AddWithValue("BBSID", mBBSID)
        cmd.Parameters.AddWithValue("Amount", mAmount)

        If Me.SqlCon.State = ConnectionState.Closed Then
            Me.SqlCon.Open()
        End If

        ' mID 0 means the line was never saved: insert it and take the new key from the OUTPUT
        ' clause. Otherwise update the row by SelviFenLineID.
        If Me.mID = 0 Then

            cmd.CommandText = "Insert into SelviFenLines (SelviFenID, BBSID, Amount) output inserted.SelviFenLineID values (@SelviFenID, @BBSID, @Amount)"

            Me.ChangeProperty(Me.mID, Convert.ToInt32(cmd.ExecuteScalar))
            MyBase.OnIdChanged()
        Else

            cmd.Parameters.AddWithValue("SelviFenLineID", Me.mID)
            cmd.CommandText = "Update SelviFenLines set SelviFenID=@SelviFenID, BBSID=@BBSID, Amount=@Amount where SelviFenLineID=@SelviFenLineID"

            cmd.ExecuteNonQuery()
        End If

        Me.SqlCon.Close()
    End Sub

    ''' <summary>
    ''' Call repeatedly with the same Reader variable. The first call, with Reader Nothing, queries
    ''' Parent's lines and hands the open reader back through ByRef; each later call fills from the
    ''' next row. True means a row was read; False means none remained and the reader is closed.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean
        If Parent Is Nothing Then
            Throw New Exception("Oppgjør ikke angitt")
        End If

        Return Me.FetchMe(Reader, "SelviFenID=" & Parent.ID, False)
    End Function


    ''' <summary>
    ''' The only rule is that the line belongs to a settlement, either through a parent object or
    ''' through a non-zero parent ID.
    ''' </summary>
    Protected Sub ValidateMe()
        Me.mError = String.Empty

        If Me.mParent Is Nothing AndAlso Me.mParentID = 0 Then
            Me.mError &= "Må tilhøre et oppgjør"
        End If

        If Me.mError = String.Empty Then

            Me.SetIsValid(True)
        Else

            Me.SetIsValid(False)
        End If
    End Sub

End Class
