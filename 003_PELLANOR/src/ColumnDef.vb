''' <summary>
''' Holds the description of one table column as plain mutable values: name, type text, identity
''' flag, default value text, a foreign table and column pair, and a nullability flag. The three
''' constructors fill different subsets of these values, and each one can be replaced later through
''' its property. Nothing is validated or checked against a database.
''' </summary>
Public Class ColumnDef


    ''' <summary>
    ''' The foreign table and column stay Nothing unless the five-argument constructor or their
    ''' properties set them.
    ''' </summary>
    Private mForeignTable As String
    Private mForeignColumn As String
    ''' <summary>
    ''' Stays Nothing unless the four-argument constructor or the StandardValue property supplies
    ''' it.
    ''' </summary>
    Private mStandardValue As String


    ''' <summary>
    ''' Leaves the default value and the foreign reference at Nothing.
    ''' </summary>
    Public Sub New(ByVal Columnname As String, ByVal ColumnType As String, ByVal Identity As Boolean)
        mColumnName = Columnname
        mColumnType = ColumnType
        mIdentity = Identity
    End Sub
    Public Sub New(ByVal Columnname As String, ByVal ColumnType As String, ByVal Identity As Boolean, ByVal StandardValue As String)
        mColumnName = Columnname
        mColumnType = ColumnType
        mIdentity = Identity
        mStandardValue = StandardValue
    End Sub
    Public Sub New(ByVal Columnname As String, ByVal ColumnType As String, ByVal Identity As Boolean, ByVal ForeignTable As String, ByVal ForeignColumn As String)
        mForeignTable = ForeignTable
        mForeignColumn = ForeignColumn
        mColumnName = Columnname
        mColumnType = ColumnType
        mIdentity = Identity
        mStandardValue = StandardValue
    End Sub
    Public Property ForeignColumn() As String
        Get
            Return mForeignColumn
        End Get
        Set(ByVal value As String)
            mForeignColumn = value
        End Set
    End Property
    Public Property ForeignTable() As String
        Get
            Return mForeignTable
        End Get
        Set(ByVal value As String)
            mForeignTable = value
        End Set
    End Property
    Private mColumnName As String


    ''' <summary>
    ''' The column type is kept as free text with no parsing.
    ''' </summary>
    Private mColumnType As String

    Private mIdentity As Boolean


    Public Property ColumnName() As String
        Get
            Return mColumnName
        End Get
        Set(ByVal value As String)
            mColumnName = value
        End Set
    End Property


    Public Property ColumnType() As String
        Get
            Return mColumnType
        End Get
        Set(ByVal value As String)
            mColumnType = value
        End Set
    End Property


    Public Property Identity() As Boolean
        Get
            Return mIdentity
        End Get
        Set(ByVal value As Boolean)
            mIdentity = value
        End Set
    End Property

    Public Property StandardValue() As String
        Get
            Return mStandardValue
        End Get
        Set(ByVal value As String)
            mStandardValue = value
        End Set
    End Property

    ''' <summary>
    ''' False makes UpdateTable create the column NOT NULL.
    ''' </summary>
    Public Property AllowNulls As Boolean = True
End Class
