' Represents a transport carrier stored in the Transporters table: its name, a tracking URL format
' and whether a package number is required. The ID constructor loads it through FetchMe, SaveMe
' inserts or updates it, and DeleteMe turns foreign-key refusals into a readable warning.
' ValidateMe requires a non-empty name and a tracking URL that String.Format accepts, and the Name
' and TrackingUrl setters rerun it. CompareTo and ToString both use the name, for sorting and
' display.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,Name,TrackingUrl,PackageNoRequired", "Name")>
Public Class Transporter
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    Private mName As String
    Private mTrackingUrl As String
    Private mPackageNoRequired As Boolean
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ID As Integer)
        ' When ID is 0 or no row matches, the object is initialized as new. Here FetchMe is called
        ' directly with no reader, and it closes the reader itself.
        If ID = 0 OrElse Not FetchMe(Nothing, "TransporterID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(Name As String)
        MyBase.Init()
        ' Going through the Name setter runs ValidateMe, so a non-empty name makes the new
        ' transporter valid straight away.
        Me.Name = Name
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Navn")>
    Public Property Name As String
        Set(value As String)
            ' Revalidates only when ChangeProperty reports an actual change.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
        Get
            Return mName
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 200, "Tracking Url")>
    Public Property TrackingUrl As String
        Set(value As String)
            If ChangeProperty(mTrackingUrl, value) Then
                OnPropertyChange("TrackingUrl")
                ValidateMe()
            End If
        End Set
        Get
            Return mTrackingUrl
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 200, "Krever sendingsnr.")>
    Public Property PackageNoRequired As Boolean
        Set(value As Boolean)
            ' PackageNoRequired plays no part in validation, so this setter skips ValidateMe.
            If ChangeProperty(mPackageNoRequired, value) Then OnPropertyChange("PackageNoRequired")
        End Set
        Get
            Return mPackageNoRequired
        End Get
    End Property

    Protected Overrides Sub DeleteMe()
        Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("TransporterID", mID)
        SqlCom.CommandText = "Delete from Transporters where TransporterID=@TransporterID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCom.ExecuteNonQuery()
        Catch sqlex As SqlClient.SqlException
            ' Same handling of error 547 as in OrderShipment, except the message includes this
            ' transporter's name.
            If sqlex.Number = 547 Then ' FK constraint
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(sqlex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.CommandText = "Select TransporterID, Name, TrackingUrl, PackageNoRequired from Transporters"
            If Filter <> "" Then SqlCom.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            Dim IdChanged As Boolean = False

            ' IdChanged fires only when the loaded ID differs. Refetching the same row therefore
            ' does not make owners, such as OrderShipment through ChildrenIdChanged, mark
            ' themselves changed.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If

            mName = IsNull(SqlReader(1), String.Empty)
            mTrackingUrl = IsNull(SqlReader(2), String.Empty)
            mPackageNoRequired = IsNull(SqlReader(3), False)

            If CloseReader Then SqlReader.Close()

            SetObjectState(ObjectStateEnum.Original)
            SetIsChanged(False)
            ValidateMe()
            If IdChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.Parameters.AddWithValue("Name", mName)
            SqlCom.Parameters.AddWithValue("TrackingUrl", mTrackingUrl)
            SqlCom.Parameters.AddWithValue("PackageNoRequired", mPackageNoRequired)
            If mID = 0 Then
                SqlCom.CommandText = "Insert into Transporters (Name, TrackingUrl, PackageNoRequired) output inserted.TransporterID Values (@Name, @TrackingUrl, @PackageNoRequired)"
                ' Raising both an ID property change and IdChanged lets bindings and owning
                ' objects pick up the newly generated key.
                ChangeProperty(mID, Convert.ToInt32(SqlCom.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCom.Parameters.AddWithValue("TransporterID", mID)
                SqlCom.CommandText = "Update Transporters set Name=@Name, TrackingUrl=@TrackingUrl, PackageNoRequired=@PackageNoRequired where TransporterID=@TransporterID"
                SqlCom.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Transportør er ikke gyldig" & Chr(13) & Chr(10) & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' ValidateMe checks the name first, then the URL. A URL error overwrites the name message,
        ' so mError holds at most one message.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        Try
            ' Applies the URL as a format string with "1234" as argument 0. "track/{0}" passes,
            ' "{1}" fails because there is only one argument, and an unbalanced brace fails too.
            ' An empty URL passes.
            String.Format(mTrackingUrl, "1234")
        Catch ex As Exception
            mError = "Ugyldig pakkesporingsurl"
        End Try

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "TransporterID"
        mName = String.Empty
        mTrackingUrl = String.Empty
        ' A new transporter starts invalid with the blank-name message, and mIsValid is assigned
        ' directly rather than through SetIsValid. mSqlId names the key column.
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mPackageNoRequired = False
        mTrackingUrl = String.Empty
        mError = "Navn kan ikke være blankt"
        ' Unlike InitMe, ClearMe goes through SetIsValid. The ID is not reset here.
        SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


    ''' <summary>
    ''' IComparable
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Casts obj to Transporter, so only other transporters can be compared. The order follows
        ' String.CompareTo on the names, which is culture-sensitive.
        Return mName.CompareTo(CType(obj, Transporter).mName)
    End Function

    Public Overrides Function ToString() As String
        ' Returns the name, so lists and combo boxes show the carrier's name.
        Return mName
    End Function

End Class
