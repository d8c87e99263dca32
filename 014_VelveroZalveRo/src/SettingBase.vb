' Stat and setting bases that the MTMS server and applications derive from (Velvero.ZalveRo.StatBagBase / SettingBase).

''' <summary>
''' A bag of counters: the derived class declares its counters as fields; StatString lists them
''' one a line ("Prefix.Name = value") and Clear sets them back to zero.
''' </summary>
Public MustInherit Class StatBagBase
    Implements IStatBag

    Private Function Fields() As System.Reflection.FieldInfo()
        Return Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
    End Function

    Public Function StatString(Optional ByVal sPrefix As String = "") As String Implements IStatBag.StatString
        Dim sb As New System.Text.StringBuilder
        For Each f As System.Reflection.FieldInfo In Fields()
            sb.Append(sPrefix & f.Name & " = " & Convert.ToString(f.GetValue(Me)) & vbCrLf)
        Next
        Return sb.ToString
    End Function

    Public Sub Clear() Implements IStatBag.Clear
        For Each f As System.Reflection.FieldInfo In Fields()
            If f.FieldType.IsValueType AndAlso Not f.IsInitOnly Then f.SetValue(Me, Activator.CreateInstance(f.FieldType))
        Next
    End Sub
End Class

''' <summary>
''' Settings held as the fields of the derived class: List, Read and Write reach them by name
''' (case-insensitive), converting the written value to the field's type.
''' </summary>
Public MustInherit Class SettingBase

    Private Function Field(ByVal sName As String) As System.Reflection.FieldInfo
        For Each f As System.Reflection.FieldInfo In Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            If String.Compare(f.Name, sName, True) = 0 Then Return f
        Next
        Return Nothing
    End Function

    Public Function List() As String()
        Dim arr As New List(Of String)
        For Each f As System.Reflection.FieldInfo In Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            arr.Add(f.Name)
        Next
        Return arr.ToArray
    End Function

    Public Function Read(ByVal sSetting As String) As Object
        Dim f As System.Reflection.FieldInfo = Field(sSetting)
        If f Is Nothing Then Return Nothing
        Return f.GetValue(Me)
    End Function

    Public Function Write(ByVal sSetting As String, ByVal oValue As Object) As Boolean
        Dim f As System.Reflection.FieldInfo = Field(sSetting)
        If f Is Nothing OrElse f.IsInitOnly Then Return False
        If oValue Is Nothing OrElse f.FieldType.IsInstanceOfType(oValue) Then
            f.SetValue(Me, oValue)
        ElseIf f.FieldType.IsEnum Then
            f.SetValue(Me, [Enum].Parse(f.FieldType, CStr(oValue), True))
        ElseIf f.FieldType Is GetType(Date) Then
            f.SetValue(Me, CDate(oValue))
        Else
            f.SetValue(Me, Convert.ChangeType(oValue, f.FieldType, Globalization.CultureInfo.InvariantCulture))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes each &lt;Setting Setting="name" Value="value"/&gt; below the node into the settings.
    ''' </summary>
    Public Shared Function ReadXMLTo(ByVal oNodeSettings As System.Xml.XmlNode, ByVal oSettings As ISettings) As Boolean
        If oNodeSettings Is Nothing Then Return False
        Dim bOK As Boolean = True
        For Each oNode As System.Xml.XmlNode In oNodeSettings.ChildNodes
            If LCase(oNode.Name) <> "setting" OrElse oNode.Attributes("Setting") Is Nothing OrElse oNode.Attributes("Value") Is Nothing Then Continue For
            If Not oSettings.Write(oNode.Attributes("Setting").Value, CObj(oNode.Attributes("Value").Value)) Then bOK = False
        Next
        Return bOK
    End Function
End Class
