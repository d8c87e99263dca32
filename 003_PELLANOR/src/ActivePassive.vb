Imports System.ComponentModel

''' <summary>
''' Status of a register entry (customer, supplier, project...). Unset reads as Active; list loads
''' of the implementing classes leave out rows whose status is not 0.
''' </summary>
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum ActivePassivEnum
    Active
    Passive
    Blocked
    Budget
End Enum

''' <summary>
''' An object with an active/passive status, checked before a linked object is used.
''' </summary>
Public Interface IActivePassive
    Property Status As ActivePassivEnum
End Interface

''' <summary>
''' The same with a status enum of the class's own (such as ArticleStatusEnum).
''' </summary>
Public Interface IActivePassive(Of T)
    Property Status As T
End Interface
