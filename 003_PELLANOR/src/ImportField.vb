''' <summary>
''' Maps one field of an import record onto a property of an ObjectBase through a
''' PropertyDescriptor. FieldNo chooses the source: a positive value is a 1-based column, a negative
''' value means DefaultValue, and zero gives an empty string. The public SetValue resolves that text
''' and then lets WhenToUpdate decide whether to write it. The private SetValue either converts the
''' text with the property's TypeConverter for the given culture, or, when a SQL name is set, works
''' through a related object reached by mProp. GetValue with an object follows the same WhenToUpdate
''' rules but returns the converted value.
''' </summary>
Public Class ImportField
    ''' <summary>
    ''' The property read or written on the target object. For lookup fields, it is the property
    ''' holding the related object.
    ''' </summary>
    Private mProp As System.ComponentModel.PropertyDescriptor
    ''' <summary>
    ''' A property of the related object held in mProp. The value is written into it when the SQL
    ''' lookup returns False.
    ''' </summary>
    Private mSubProp As System.ComponentModel.PropertyDescriptor
    ''' <summary>
    ''' When empty, the value is written directly. When set, it names the column used to build the
    ''' lookup filter.
    ''' </summary>
    Private mSqlName As String = String.Empty
    ''' <summary>
    ''' A value of 0, which is also what Clear sets, leaves the field unmapped and gives an empty
    ''' string.
    ''' </summary>
    Private mFieldNo As Integer
    Private mDefault As String = String.Empty
    Private mConversionTable As ConversionTable
    Private mName As String = String.Empty
    Private mWhenToUpdate As WhenToUpdate

    Public Sub New(ByVal Name As String, ByVal SqlName As String)
        Me.mName = Name
        Me.mSqlName = SqlName
    End Sub

    ''' <summary>
    ''' Creates a direct-write field, because mSqlName stays empty.
    ''' </summary>
    Public Sub New(ByVal Prop As System.ComponentModel.PropertyDescriptor, ByVal Name As String)
        Me.mProp = Prop
        Me.mName = Name
    End Sub

    ''' <summary>
    ''' Creates a lookup field, because a non-empty SqlName sends SetValue down the filter path.
    ''' </summary>
    Public Sub New(ByVal Prop As System.ComponentModel.PropertyDescriptor, ByVal SubProp As System.ComponentModel.PropertyDescriptor, ByVal Name As String, ByVal SqlName As String)
        Me.mProp = Prop
        Me.mSubProp = SubProp
        Me.mName = Name
        Me.mSqlName = SqlName
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public Property FieldNo() As Integer
        Get
            Return Me.mFieldNo
        End Get
        Set(ByVal value As Integer)
            Me.mFieldNo = value
        End Set
    End Property

    Public Property WhenToUpdate() As WhenToUpdate
        Get
            Return mWhenToUpdate
        End Get
        Set(ByVal value As WhenToUpdate)
            mWhenToUpdate = value
        End Set
    End Property
    Public Property DefaultValue() As String
        Get
            Return mDefault
        End Get
        Set(ByVal value As String)
            Me.mDefault = value
        End Set
    End Property
    Public Property ConversionTable() As ConversionTable
        Get
            Return Me.mConversionTable
        End Get
        Set(ByVal value As ConversionTable)
            Me.mConversionTable = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the mapping to unmapped with the Always rule. The property descriptors, name and
    ''' conversion table are kept.
    ''' </summary>
    Public Sub Clear()
        Me.mDefault = String.Empty
        Me.mFieldNo = 0
        Me.mWhenToUpdate = PELLANOR.WhenToUpdate.Always
    End Sub

    ''' <summary>
    ''' With a sub-property, returns its declaring type and its name, for example "Customer.Code".
    ''' Otherwise it returns the plain property name.
    ''' </summary>
    Public Function GetPropertyName() As String
        If Not Me.mSubProp Is Nothing Then
            Return Me.mSubProp.ComponentType.Name & "." & Me.mSubProp.Name
        End If

        Return Me.mProp.Name
    End Function

    ''' <summary>
    ''' Given the fields "a", " b " and "c " with FieldNo 3, returns "c". A FieldNo of 5 gives ""
    ''' because it is out of range, and -1 gives the trimmed default.
    ''' </summary>
    Public Function GetValue(ByVal ImportFileFields As List(Of String)) As String
        Dim fi As String = String.Empty
        If Me.mFieldNo > 0 Then
            If Me.mFieldNo <= ImportFileFields.Count Then
                fi = ImportFileFields(Me.mFieldNo - 1).Trim
            End If
        ElseIf Me.mFieldNo < 0 Then
            fi = Me.mDefault.Trim
        End If
        Return fi
    End Function
    ''' <summary>
    ''' Every conversion error is swallowed, so a failed or skipped conversion returns Nothing.
    ''' </summary>
    Public Function GetValue(ByRef Obj As ObjectBase, ByVal ImportFileFields As List(Of String), ByVal Culture As System.Globalization.CultureInfo) As Object
        Dim fi As String = GetValue(ImportFileFields)
        Dim objRtnVal As Object = Nothing
        Select Case mWhenToUpdate
            Case WhenToUpdate.Always
                Try
                    objRtnVal = mProp.Converter.ConvertFromString(Nothing, Culture, fi)
                Catch ex As Exception
                End Try

            Case WhenToUpdate.NoBlanks
                If fi <> String.Empty Then
                    Try
                        objRtnVal = mProp.Converter.ConvertFromString(Nothing, Culture, fi)
                    Catch ex As Exception
                    End Try

                End If
            Case WhenToUpdate.ReceivingEmpty          'Receiving Value is Empty
                ' ReceivingEmpty writes only when the current value is still empty. That means ""
                ' for strings, the type's default (such as 0 for Integer) for other types, or an
                ' ID of 0 on a related object.
                If mProp.ComponentType Is Obj.GetType Then      'Component Type is of the same type as Obj
                    If mSubProp Is Nothing Then                 ' No subProp
                        If mProp.PropertyType Is GetType(String) Then   'If Property is string
                            If mProp.GetValue(Obj) = String.Empty Then  'If value is set to String.Empty(make sure default string is set to nully(empty_)
                                Try
                                    objRtnVal = mProp.Converter.ConvertFromString(Nothing, Culture, fi)
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            ' Activator.CreateInstance yields the default value of a value type,
                            ' so this tests whether the property is still unset.
                            If mProp.GetValue(Obj) = Activator.CreateInstance(mProp.PropertyType) Then
                                Try
                                    objRtnVal = mProp.Converter.ConvertFromString(Nothing, Culture, fi)
                                Catch ex As Exception
                                End Try

                            End If
                        End If
                    Else
                        If mProp.GetValue(Obj).ID = 0 Then
                            Try
                                objRtnVal = mProp.Converter.ConvertFromString(Nothing, Culture, fi)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Else
                    Call SetValue(Obj, fi, Culture)
                End If
        End Select
        Return objRtnVal
    End Function

    ''' <summary>
    ''' Resolves the record text, then writes it according to WhenToUpdate. NoBlanks skips empty
    ''' text, so existing values survive blank columns.
    ''' </summary>
    Public Sub SetValue(ByRef Obj As ObjectBase, ByVal ImportFileFields As List(Of String), ByVal Culture As System.Globalization.CultureInfo)
        Dim fi As String = GetValue(ImportFileFields)
        Select Case mWhenToUpdate
            Case WhenToUpdate.Always
                SetValue(Obj, fi, Culture)
            Case WhenToUpdate.NoBlanks
                If fi <> String.Empty Then
                    SetValue(Obj, fi, Culture)
                End If
            Case WhenToUpdate.ReceivingEmpty          'Receiving Value is Empty
                If mProp.ComponentType Is Obj.GetType Then      'Component Type is of the same type as Obj
                    If mSubProp Is Nothing Then                 ' No subProp
                        If mProp.PropertyType Is GetType(String) Then   'If Property is string
                            If mProp.GetValue(Obj) = String.Empty Then  'If value is set to String.Empty(make sure default string is set to nully(empty_)
                                SetValue(Obj, fi, Culture)
                            End If
                        Else
                            If mProp.GetValue(Obj) = Activator.CreateInstance(mProp.PropertyType) Then
                                SetValue(Obj, fi, Culture)
                            End If
                        End If
                    Else
                        If mProp.GetValue(Obj).ID = 0 Then
                            SetValue(Obj, fi, Culture)
                        End If
                    End If
                Else
                    ' When the property is declared on a type other than Obj's, the empty check is
                    ' skipped and the value is always written.
                    Call SetValue(Obj, fi, Culture)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Any exception is swallowed, leaving the property unchanged. For Image properties, the text
    ''' is used as a file path and the picture is loaded from that file.
    ''' </summary>
    Private Sub SetValue(ByRef Obj As ObjectBase, ByVal Value As String, ByVal Culture As System.Globalization.CultureInfo)
        If Me.mSqlName = String.Empty Then
            Try
                If mProp.PropertyType Is GetType(System.Drawing.Image) Then
                    mProp.SetValue(Obj, System.Drawing.Image.FromFile(Value))
                Else
                    mProp.SetValue(Obj, mProp.Converter.ConvertFromString(Nothing, Culture, Value))
                End If
            Catch ex As Exception
            End Try
        Else
            ' Quotes are doubled to make the filter. With mSqlName "Code" and the text O'Brien, it
            ' becomes Code='O''Brien'.
            Dim s = mSqlName & "='" & Value.Replace("'", "''") & "'"
            ' When Fetch returns False, the text goes into the sub-property and AcceptChanges is
            ' called on the related object.
            If Not mProp.GetValue(Obj).Fetch(s) Then
                Try
                    mSubProp.SetValue(mProp.GetValue(Obj), Value)
                    mProp.GetValue(Obj).AcceptChanges()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Public Function GetPropertyValue(ByVal Obj As ObjectBase) As Object
        Return mProp.GetValue(Obj)
    End Function

    ''' <summary>
    ''' Needs a sub-property. It reads that sub-property from the object currently held in mProp.
    ''' </summary>
    Public Function GetSubPropertyValue(ByVal Obj As ObjectBase) As Object
        Return mSubProp.GetValue(mProp.GetValue(Obj))
    End Function

End Class
