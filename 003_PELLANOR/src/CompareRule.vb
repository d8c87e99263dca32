Imports System.ComponentModel

''' <summary>
''' One comparison of a FilterRule against one property of an item. Kind is set by FilterRule from
''' the expression's first character: 0 equal, 1 from (at least), 2 to (at most), 3 not equal
''' (!), 4 greater than (&gt;), 5 less than (&lt;), 6 contains (*), 7 does not contain (#), 8 fuzzy
''' (~, Jaro-Winkler similarity of at least FuzzyLimit). The column form (¤) compares the property
''' with another property of the same item, equal within the given difference. Numbers and dates
''' compare as such, everything else as text ignoring case.
''' </summary>
Public Class CompareRule(Of T)
    Public Const FuzzyLimit As Single = 0.8

    Public Operation As FilterOperation
    Private mKind As Integer
    Private mValue As String
    Private mProperty As PropertyDescriptor
    Private mCompareTo As PropertyDescriptor
    Private mDifference As Decimal

    Public Sub New(ByVal Operation As FilterOperation, ByVal Kind As Integer, ByVal Value As String, ByVal PublicProperty As PropertyDescriptor)
        Me.Operation = Operation
        mKind = Kind
        mValue = Value
        mProperty = PublicProperty
    End Sub

    Public Sub New(ByVal Operation As FilterOperation, ByVal CompareTo As PropertyDescriptor, ByVal PublicProperty As PropertyDescriptor, ByVal Difference As Decimal)
        Me.Operation = Operation
        mKind = -1
        mCompareTo = CompareTo
        mProperty = PublicProperty
        mDifference = Difference
    End Sub

    Public Function Valid(ByVal Value As T) As Boolean
        Dim v As Object = mProperty.GetValue(Value)
        If mKind = -1 Then
            Dim other As Object = mCompareTo.GetValue(Value)
            If v Is Nothing OrElse other Is Nothing Then Return v Is other
            Return Math.Abs(CDec(v) - CDec(other)) <= mDifference
        End If
        Dim text As String = If(v Is Nothing, String.Empty, v.ToString)
        Select Case mKind
            Case 6
                Return text.IndexOf(mValue, StringComparison.CurrentCultureIgnoreCase) >= 0
            Case 7
                Return text.IndexOf(mValue, StringComparison.CurrentCultureIgnoreCase) < 0
            Case 8
                Return Jaro_Winkler.GetDistance(text, mValue) >= FuzzyLimit
        End Select
        Dim c As Integer = Compare(v, text)
        Select Case mKind
            Case 0 : Return c = 0
            Case 1 : Return c >= 0
            Case 2 : Return c <= 0
            Case 3 : Return c <> 0
            Case 4 : Return c > 0
            Case 5 : Return c < 0
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The item's value against the rule's value, as a number or date when both read as one.
    ''' </summary>
    Private Function Compare(ByVal v As Object, ByVal text As String) As Integer
        Dim d As Decimal, vd As Decimal
        Dim dt As Date
        If TypeOf v Is Date AndAlso Date.TryParse(mValue, dt) Then Return CDate(v).CompareTo(dt)
        If v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso Decimal.TryParse(text, vd) AndAlso Decimal.TryParse(mValue, d) Then Return vd.CompareTo(d)
        Return String.Compare(text, mValue, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class
