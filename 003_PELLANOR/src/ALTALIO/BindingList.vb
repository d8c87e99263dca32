Imports System.ComponentModel

Namespace ALTALIO
    ''' <summary>
    ''' The binding list that SmartList builds on: System.ComponentModel.BindingList with a way for the
    ''' list to tell bound controls of a change, such as one Reset after loading many rows.
    ''' </summary>
    Public Class BindingList(Of T)
        Inherits System.ComponentModel.BindingList(Of T)

        ''' <summary>
        ''' Where AddNew put the row that is not yet committed by EndNew, or -1.
        ''' </summary>
        Protected mAddNewPos As Integer = -1

        Protected Overrides Function AddNewCore() As Object
            Dim o As Object = MyBase.AddNewCore()
            mAddNewPos = IndexOf(CType(o, T))
            Return o
        End Function

        Public Overrides Sub EndNew(ByVal itemIndex As Integer)
            If itemIndex = mAddNewPos Then mAddNewPos = -1
            MyBase.EndNew(itemIndex)
        End Sub

        Public Overrides Sub CancelNew(ByVal itemIndex As Integer)
            If itemIndex = mAddNewPos Then mAddNewPos = -1
            MyBase.CancelNew(itemIndex)
        End Sub

        Protected Sub FireListChanged(ByVal type As ListChangedType, ByVal index As Integer)
            OnListChanged(New ListChangedEventArgs(type, index))
        End Sub
    End Class
End Namespace
