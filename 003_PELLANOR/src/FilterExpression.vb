' Turns a semicolon-separated filter string for one property into a readable Norwegian phrase and
' into a chain of compare rules for items of type T. FilterExpression holds the operation, the
' property descriptor and the raw string, and ToString renders that string. FilterRule takes a
' FilterExpression and parses the same string into CompareRule objects. Both loops read the same
' prefix characters, so a syntax change must go into both. FilterRule.Valid then folds the rules
' left to right with short-circuit And/Or.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class FilterExpression
    Private mOperation As FilterOperation = FilterOperation.And
    Private mPublicProperty As PropertyDescriptor

    Private mExpression As String
    Private mGlobalizedName As String
    Public Sub New()

    End Sub
    Public Sub New(ByVal Operation As FilterOperation, ByVal PublicProperty As PropertyDescriptor, ByVal Expression As String)
        Me.mOperation = Operation
        Me.mPublicProperty = PublicProperty
        Me.mExpression = Expression
    End Sub
    Public Property Operation() As FilterOperation
        Get
            Return mOperation
        End Get
        Set(ByVal value As FilterOperation)
            mOperation = value
        End Set
    End Property
    Public ReadOnly Property PublicProperty() As PropertyDescriptor
        Get
            Return mPublicProperty
        End Get
    End Property
    Public ReadOnly Property GlobalizedName() As String
        Get
            ' Resolved once and cached. A MyPropertyDescriptor supplies its own GlobalizedName;
            ' otherwise an ALTALIOAttribute's Name is used; otherwise the plain property name.
            If mGlobalizedName Is Nothing Then
                Dim pd As MyPropertyDescriptor = TryCast(mPublicProperty, MyPropertyDescriptor)
                If pd Is Nothing Then
                    Dim a As ALTALIOAttribute = CType(mPublicProperty.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
                    If a Is Nothing Then
                        mGlobalizedName = mPublicProperty.Name
                    Else
                        mGlobalizedName = a.Name
                    End If
                Else
                    mGlobalizedName = pd.GlobalizedName
                End If
            End If
            Return mGlobalizedName
        End Get
    End Property
    Public Property Expression() As String
        Get
            Return mExpression
        End Get
        Set(ByVal value As String)
            mExpression = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' Ved endring husk å endre i Filter.BuildWhere
        Const SpecialChars As String = "!<>*#~§¤"

        Dim l As New List(Of String)
        Dim e As String
        Dim i As Integer

        ' Each segment becomes one phrase and the phrases are joined with " eller ", e.g.
        ' "10-20;!5" gives "X fra 10 til 20 eller X ulik 5".
        For Each e In Split(Me.mExpression, ";")
            ' OrElse keeps e(0) from being read on an empty segment, which renders as "Name=".
            If e = String.Empty OrElse InStr(SpecialChars, e(0)) = 0 Then
                ' Trimming dashes first lets a leading minus act as a sign, and searching from
                ' index 1 keeps it on the lower bound: "-5-3" splits into "-5" and "3", while "-5"
                ' alone is an equality.
                If e.Trim("-"c).Contains("-") Then
                    i = e.IndexOf("-", 1)
                    l.Add(GlobalizedName & " fra " & e.Substring(0, i) & " til " & e.Substring(i + 1))
                Else
                    l.Add(GlobalizedName & "=" & e)
                End If
            ElseIf e(0) = "!" Then
                l.Add(GlobalizedName & " ulik " & e.Substring(1))
            ElseIf e(0) = ">" Then
                l.Add(GlobalizedName & ">" & e.Substring(1))
            ElseIf e(0) = "<" Then
                l.Add(GlobalizedName & "<" & e.Substring(1))
            ElseIf e(0) = "*" Then
                l.Add(GlobalizedName & " inneholder " & e.Substring(1))
            ElseIf e(0) = "#" Then
                l.Add(GlobalizedName & " inneholder ikke " & e.Substring(1))
            ElseIf e(0) = "~" Then
                l.Add(GlobalizedName & " fuzzy " & e.Substring(1))
            ElseIf e(0) = "§" Then
                l.Add(GlobalizedName & " SQL")
            ElseIf e(0) = "¤" Then
                ' Only the column name before # is shown; the number after it is dropped.
                l.Add(GlobalizedName & " sammenlignet med kolonne " & e.Substring(1).Split("#"c)(0))
            End If
        Next
        Return Join(l.ToArray, " eller ")
    End Function
End Class

Public Class FilterRule(Of T)

    Public Operation As FilterOperation
    Private mPublicProperty As PropertyDescriptor
    Private mCompareRule As New List(Of CompareRule(Of T))
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gives each segment rules with a code per prefix: 0 for a plain value, 1 and 2 for range
    ''' bounds, and 3 to 8 for ! &gt; &lt; * # ~ in that order. The ¤ prefix uses a separate
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal FilterExpression As FilterExpression)
        ' Ved endring husk Filter.ParseExpression(Of T)
        Const SpecialChars As String = "!<>*#~§¤"

        Me.Operation = FilterExpression.Operation
        Me.mPublicProperty = FilterExpression.PublicProperty

        Dim e As String
        Dim i As Integer
        For Each e In Split(FilterExpression.Expression, ";")
            If e = String.Empty OrElse InStr(SpecialChars, e(0)) = 0 Then
                If e.Trim("-"c).Contains("-") Then
                    i = e.IndexOf("-", 1)
                    ' The lower bound opens a new Or group and the upper bound is And-ed onto it,
                    ' so "10-20;30" evaluates as (lower and upper) or equal to 30.
                    mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 1, e.Substring(0, i), FilterExpression.PublicProperty))
                    mCompareRule.Add(New CompareRule(Of T)(FilterOperation.And, 2, e.Substring(i + 1), FilterExpression.PublicProperty))
                Else
                    mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 0, e, FilterExpression.PublicProperty))
                End If
            ElseIf e(0) = "!" Then
                ' Is And-ed onto the preceding rules instead of starting a new alternative.
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.And, 3, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = ">" Then
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 4, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = "<" Then
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 5, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = "*" Then
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 6, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = "#" Then
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 7, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = "~" Then
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 8, e.Substring(1), FilterExpression.PublicProperty))
            ElseIf e(0) = "§" Then
                ' Runs the segment text as a query; each row's first column becomes an Or-ed
                ' equality rule.
                Dim c As New SqlConnection(Database.CurrentDatabase)
                Dim cmd As SqlCommand = c.CreateCommand
                cmd.CommandText = e.Substring(1)
                Dim re As SqlDataReader
                c.Open()
                Try
                    re = cmd.ExecuteReader()
                Catch ex As Exception
                    c.Close()
                    Throw
                End Try
                Do While re.Read
                    mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, 0, re.Item(0).ToString, FilterExpression.PublicProperty))
                Loop
                c.Close()
                ' Counts the whole rule list, so it throws only when neither this query nor any
                ' earlier segment produced a rule.
                If mCompareRule.Count = 0 Then Throw New FormatException("SQLsetning ga ingen resultater")
            ElseIf e(0) = "¤" Then
                Dim o As String() = e.Substring(1).Split("#"c)
                Dim d As Decimal = 0
                ' The number after # is optional; when it is missing or unparseable, d stays 0.
                If o.Length > 1 Then Decimal.TryParse(o(1), d)
                ' Find with ignoreCase True matches the column name case-insensitively among T's
                ' item properties.
                Dim p As PropertyDescriptor = ObjectBase.GetItemProperties(GetType(T)).Find(o(0), True)
                If p Is Nothing Then Throw New FormatException(o(0) & " er ikke en gyldig egenskap")
                mCompareRule.Add(New CompareRule(Of T)(FilterOperation.Or, p, FilterExpression.PublicProperty, d))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs at least one rule. Folds left to right without precedence. An Or rule returns True
    ''' once the running result is True, and an And rule returns False once it is False. Otherwise
    ''' the next rule's result replaces the running value.
    ''' </summary>
    Public Function Valid(ByVal Value As T) As Boolean

        Dim v As Boolean = mCompareRule(0).Valid(Value)

        Dim i As Integer
        For i = 1 To mCompareRule.Count - 1
            If mCompareRule(i).Operation = FilterOperation.Or Then
                If v Then Return v
                v = v Or mCompareRule(i).Valid(Value)
            Else
                If Not v Then Return False
                v = v And mCompareRule(i).Valid(Value)
            End If
        Next
        Return v

    End Function
End Class
