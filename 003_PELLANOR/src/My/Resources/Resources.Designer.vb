Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PELLANOR.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Filter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Filter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

Namespace My.Resources
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Class LocalizedStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PELLANOR.LocalizedStrings", GetType(LocalizedStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property ActivePassivEnum_Active() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ActivePassivEnum_Active", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivePassivEnum_Blocked() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ActivePassivEnum_Blocked", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivePassivEnum_Passive() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ActivePassivEnum_Passive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_Equal() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_Equal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_LessThan() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_LessThan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_LessThanOrEqual() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_LessThanOrEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_MoreThan() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_MoreThan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_MoreThanOrEqual() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_MoreThanOrEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_None() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_None", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompareOperator_NotEqual() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("CompareOperator_NotEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Divider_Comma() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("Divider_Comma", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Divider_Custom() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("Divider_Custom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Divider_Semicolon() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("Divider_Semicolon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Divider_Tab() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("Divider_Tab", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileType_Excel() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("FileType_Excel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FileType_TextFile() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("FileType_TextFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FilterOperation_And() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("FilterOperation_And", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FilterOperation_Or() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("FilterOperation_Or", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectStateEnum_Added() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ObjectStateEnum_Added", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectStateEnum_Deleted() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ObjectStateEnum_Deleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectStateEnum_Modified() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ObjectStateEnum_Modified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectStateEnum_Unchanged() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("ObjectStateEnum_Unchanged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RuleOperator_Equal() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("RuleOperator_Equal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RuleOperator_LessThan() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("RuleOperator_LessThan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RuleOperator_MoreThan() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("RuleOperator_MoreThan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RuleOperator_NotEqual() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("RuleOperator_NotEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WhenToUpdate_Always() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("WhenToUpdate_Always", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WhenToUpdate_NoBlanks() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("WhenToUpdate_NoBlanks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WhenToUpdate_ReceivingEmpty() As String
            Get
                Return Global.PELLANOR.My.Resources.LocalizedStrings.ResourceManager.GetString("WhenToUpdate_ReceivingEmpty", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
