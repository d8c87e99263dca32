' Collects, on first use, every property in the executing assembly that carries an
' OverridableFormatAttribute, wrapping each in a CustomFormat, and looks up a member's format by
' class and member name. Refresh copies override strings from the CustomFormats table into those
' wrappers. Save writes them back, deleting rows for blank overrides and updating or inserting the
' rest. All methods share one cached list, and each CustomFormat reads and writes the attribute
' instance it was built with.
Imports System.Collections.Generic
Imports PELLANOR

Public Class CustomFormats

    Private Shared mCustomFormats As List(Of CustomFormat)
    ''' <summary>
    ''' Builds the list lazily: the scan runs only while mCustomFormats is Nothing, so the first
    ''' caller pays for the reflection and later calls get the same list.
    ''' </summary>
    Private Shared ReadOnly Property ls As List(Of CustomFormat)
        Get
            If mCustomFormats Is Nothing Then
                mCustomFormats = New List(Of CustomFormat)
                Dim allTypes As Type()
                Try
                    allTypes = System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    ' When some types fail to load, ex.Types keeps the loaded ones and holds
                    ' Nothing for the failed ones, hence the null check inside the loop.
                    allTypes = ex.Types
                Catch ex As Exception
                    ' mCustomFormats is already assigned, so any other failure leaves an empty
                    ' list that stays cached and is never rescanned.
                    Return mCustomFormats
                End Try

                If allTypes Is Nothing Then
                    Return mCustomFormats
                End If

                For Each t In allTypes
                    If t IsNot Nothing Then
                        For Each p As System.ComponentModel.PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(t)
                            ' Item returns Nothing for properties without the attribute, so only
                            ' marked properties get a wrapper.
                            Dim att As OverridableFormatAttribute = p.Attributes.Item(GetType(OverridableFormatAttribute))
                            If att IsNot Nothing Then
                                mCustomFormats.Add(New CustomFormat(p, att))
                            End If
                        Next
                    End If
                Next
            End If
            Return mCustomFormats
        End Get
    End Property

    Public Shared Function GetCustomFormat(className As String, memberName As String, fallback As String) As String
        For Each f As CustomFormat In ls
            ' The first matching entry wins, and the fallback is returned when nothing matches,
            ' including when the list is empty.
            If f.ClassName = className AndAlso f.MemberName = memberName Then Return f.Format
        Next
        Return fallback
    End Function

    Public Shared Function GetCustomFormats() As List(Of CustomFormat)
        Return ls
    End Function

    Public Shared Sub Refresh()
        ' Records which entries got a database row, so entries whose rows are gone can be cleared
        ' afterwards; CustomFormat does not override equality, so this compares by reference
        ' against the same cached instances.
        Dim overridenFormats As New HashSet(Of CustomFormat)
        Using conn As New SqlClient.SqlConnection(Database.CurrentDatabase), cmd As New SqlClient.SqlCommand("select ClassName, Membername, Format from CustomFormats", conn)
            conn.Open()
            Using rd = cmd.ExecuteReader
                While rd.Read
                    ' Each row is checked against the whole list, and a row naming no known
                    ' property is ignored.
                    For Each f In ls
                        If f.ClassName = rd.GetString(0) AndAlso f.MemberName = rd.GetString(1) Then
                            f.OverriddenFormat = rd.GetString(2)
                            overridenFormats.Add(f)
                        End If
                    Next
                End While
            End Using
        End Using

        'clean up formats no longer overriden
        For Each f In ls
            If Not overridenFormats.Contains(f) Then f.OverriddenFormat = String.Empty
        Next
    End Sub

    Public Shared Sub Save()
        ' This command text is replaced for every entry below; only the connection and the three
        ' parameters are reused.
        Using conn As New SqlClient.SqlConnection(Database.CurrentDatabase), cmd As New SqlClient.SqlCommand("update CustomFormats set Format=@Format where ClassName=@ClassName and Membername=@MemberName", conn)
            cmd.Parameters.Add("ClassName", SqlDbType.VarChar)
            cmd.Parameters.Add("Membername", SqlDbType.VarChar)
            cmd.Parameters.Add("Format", SqlDbType.VarChar)

            conn.Open()

            For Each cf In ls
                cmd.Parameters("ClassName").Value = cf.ClassName
                cmd.Parameters("Membername").Value = cf.MemberName
                ' If() keeps Nothing out of the parameter value.
                cmd.Parameters("Format").Value = If(cf.OverriddenFormat, String.Empty)
                ' A blank or whitespace override deletes the row instead of storing an empty
                ' format.
                If String.IsNullOrWhiteSpace(cf.OverriddenFormat) Then
                    cmd.CommandText = "delete from CustomFormats where ClassName=@ClassName and Membername=@MemberName"
                    cmd.ExecuteNonQuery()
                Else
                    cmd.CommandText = "update CustomFormats set Format=@Format where ClassName=@ClassName and Membername=@MemberName"
                    ' Update runs first, and zero affected rows means no row exists yet. For
                    ' example, a new override "N2" on a member with no row updates nothing, so the
                    ' insert runs.
                    If cmd.ExecuteNonQuery = 0 Then
                        cmd.CommandText = "insert into CustomFormats (ClassName, Membername, Format) values (@ClassName, @Membername, @Format)"
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Identified by the full type name plus the property name, which is how both database methods
    ''' match rows.
    ''' </summary>
    Public Class CustomFormat
        Private mMemberAttribute As PELLANOR.OverridableFormatAttribute

        Public Sub New(p As ComponentModel.PropertyDescriptor, memberAttribute As PELLANOR.OverridableFormatAttribute)
            _ClassName = p.ComponentType.FullName
            _MemberName = p.Name
            mMemberAttribute = memberAttribute
            _LocalizedMemberName = memberAttribute.Name

            ' Falls back to the type's short name when the class has no ALTALIOClassAttribute.
            Dim c As PELLANOR.ALTALIOClassAttribute = ComponentModel.TypeDescriptor.GetAttributes(p.ComponentType).Item(GetType(PELLANOR.ALTALIOClassAttribute))
            If c Is Nothing Then
                _LocalizedClassName = p.ComponentType.Name
            Else
                _LocalizedClassName = c.LocalizedClassName
            End If

        End Sub

        Private _ClassName As String
        Public ReadOnly Property ClassName As String
            Get
                Return _ClassName
            End Get
        End Property

        Private _MemberName As String
        Public ReadOnly Property MemberName As String
            Get
                Return _MemberName
            End Get
        End Property

        Private _LocalizedClassName As String
        Public ReadOnly Property LocalizedClassName As String
            Get
                Return _LocalizedClassName
            End Get
        End Property

        Private _LocalizedMemberName As String
        Public ReadOnly Property LocalizedMemberName As String
            Get
                Return _LocalizedMemberName
            End Get
        End Property

        ''' <summary>
        ''' Has no backing field; the value lives on the attribute passed to the constructor.
        ''' </summary>
        Public Property OverriddenFormat As String
            Set(value As String)
                mMemberAttribute.OverriddenFormat = value
            End Set
            Get
                Return mMemberAttribute.OverriddenFormat
            End Get
        End Property

        ReadOnly Property Format As String
            Get
                Return mMemberAttribute.Format
            End Get
        End Property
    End Class

End Class
