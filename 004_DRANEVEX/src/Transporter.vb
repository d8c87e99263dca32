' Represents a carrier row in the Transporters table: a name, a tracking URL template and whether
' a package number is required. Name and TrackingUrl are revalidated on every change, and SaveMe
' refuses to write while either check fails. FetchMe raises IdChanged only when the loaded ID
' differs, and OrderShipment listens for that through its lazily built Transporter. Instances sort
' and display by name.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
<ALTALIOClass("ID,Name,TrackingUrl,PackageNoRequired", "Name")> _
Public Class Transporter
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    Private mName As String
    Private mTrackingUrl As String
    Private mPackageNoRequired As Boolean
    Private mError As String

#Region "Contrsuctors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Calls FetchMe directly with no reader, so the query runs and the reader closes itself; a
    ''' zero or unknown ID leaves an empty, invalid carrier.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "TransporterID=" & ID, True) Then Init()
    End Sub

    ''' <summary>
    ''' The name goes through the property setter, so validation runs and a non-empty name makes the
    ''' new carrier valid.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

#End Region

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 200, "Tracking Url")> _
Public Property TrackingUrl() As String
        Get
            Return mTrackingUrl
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mTrackingUrl, Value) Then
                OnPropertyChange("TrackingUrl")
                ValidateMe()
            End If
        End Set
    End Property

    ''' <summary>
    ''' No validation rule depends on this flag, so the setter does not revalidate.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Text, "", 200, "Krever sendingsnr.")> _
    Public Property PackageNoRequired() As Boolean
        Get
            Return mPackageNoRequired
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPackageNoRequired, value) Then OnPropertyChange("PackageNoRequired")
        End Set
    End Property

    ''' <summary>
    ''' The connection is closed in Finally whether or not the delete succeeds; a foreign-key
    ''' refusal becomes a WarningException naming this carrier and the referring table.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("TransporterID", mID)
        SqlCmd.CommandText = "Delete from Transporters where TransporterID=@TransporterID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Try
            SqlCmd.ExecuteNonQuery()

        Catch exp As SqlException
            If exp.Number = 547 Then ' object is being used by another procedure
                Throw (New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(exp.Message))))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select TransporterID, Name, TrackingUrl, PackageNoRequired from Transporters"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            Dim IdChanged As Boolean = False
            ' IdChanged is raised only when the row's ID differs from the current one, so
            ' refetching the same carrier does not trigger OrderShipment.ChildrenIdChanged.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = IsNull(SqlReader.Item(1), String.Empty)
            mTrackingUrl = IsNull(SqlReader.Item(2), String.Empty)
            mPackageNoRequired = IsNull(SqlReader.Item(3), False)

            If CloseReader Then SqlReader.Close()

            SetObjectState(IObjectBase.ObjectStateEnum.vsUnchanged)
            SetIsChanged(False)
            ValidateMe()
            If IdChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' New carriers get their key from OUTPUT inserted.TransporterID and raise both an ID property
    ''' change and IdChanged; existing carriers are updated in place.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("TrackingUrl", mTrackingUrl)
            SqlCmd.Parameters.AddWithValue("PackageNoRequired", mPackageNoRequired)

            If mID = 0 Then
                SqlCmd.CommandText = "Insert into Transporters (Name, TrackingUrl, PackageNoRequired) output inserted.TransporterID Values (@Name, @TrackingUrl, @PackageNoRequired)"

                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("TransporterID", mID)
                SqlCmd.CommandText = "Update Transporters set Name=@Name, TrackingUrl=@TrackingUrl, PackageNoRequired=@PackageNoRequired where TransporterID=@TransporterID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Transportør er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' mName must not be Nothing here; InitMe, ClearMe and FetchMe all set it to at least an
        ' empty string.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        Try
            ' TrackingUrl is tried as a composite format string with a sample package number. Text
            ' with {0} where the number goes, or with no placeholder at all, passes, while a lone
            ' brace or an index such as {1} throws. A URL failure replaces the name message, so
            ' only one message is kept.
            Dim Dummy As String = String.Format(mTrackingUrl, "1234")
        Catch exp As Exception
            mError = "Ugyldig pakkesporingsurl"
        End Try
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' A blank carrier starts invalid, with the name message set directly and no validity change
    ''' raised; mSqlId is set to the key column name.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "TransporterID"
        mName = String.Empty
        mTrackingUrl = String.Empty
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mPackageNoRequired = False
        mTrackingUrl = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Orders carriers by name using culture-sensitive string comparison; obj must be a Transporter
    ''' or the cast throws.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements Global.System.IComparable.CompareTo
        Return mName.CompareTo(DirectCast(obj, Transporter).mName)
    End Function

    ''' <summary>
    ''' Returns the name, so a carrier shows as its name wherever it is turned into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
