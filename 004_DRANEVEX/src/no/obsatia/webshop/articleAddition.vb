' Holds one article addition as exchanged with a SOAP web shop service, and XmlSerializer writes
' each property as an unqualified child element. Each property only stores and returns its backing
' field, with no checks. The Integer properties externalId and sortOrder each pair with a
' Specified flag. XmlSerializer checks that flag before writing the element and sets it when it
' reads one. The flags themselves are marked XmlIgnore, so they never appear in the XML.
Option Strict Off
Option Explicit On

Namespace no.obsatia.webshop
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
Public Class articleAddition
    
    Private externalIdField As Integer
    
    ''' <summary>
    ''' This flag is False by default, so externalId is left out of the XML, even when it is
    ''' nonzero, until the flag is set to True.
    ''' </summary>
    Private externalIdFieldSpecified As Boolean
    
    Private infoField As String
    
    ''' <summary>
    ''' Each array item is written as its own listArticleAdditionLine element, with no enclosing
    ''' element around the list.
    ''' </summary>
    Private listArticleAdditionLineField() As articleAdditionLine
    
    Private sortOrderField As Integer
    
    ''' <summary>
    ''' The same rule applies to sortOrder: the element is written only while this flag is True.
    ''' </summary>
    Private sortOrderFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property externalId() As Integer
        Get
            Return Me.externalIdField
        End Get
        Set
            Me.externalIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property externalIdSpecified() As Boolean
        Get
            Return Me.externalIdFieldSpecified
        End Get
        Set
            Me.externalIdFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property info() As String
        Get
            Return Me.infoField
        End Get
        Set
            Me.infoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("listArticleAdditionLine", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
    Public Property listArticleAdditionLine() As articleAdditionLine()
        Get
            Return Me.listArticleAdditionLineField
        End Get
        Set
            Me.listArticleAdditionLineField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property sortOrder() As Integer
        Get
            Return Me.sortOrderField
        End Get
        Set
            Me.sortOrderField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property sortOrderSpecified() As Boolean
        Get
            Return Me.sortOrderFieldSpecified
        End Get
        Set
            Me.sortOrderFieldSpecified = value
        End Set
    End Property
End Class

End Namespace
