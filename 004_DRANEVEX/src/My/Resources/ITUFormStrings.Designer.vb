Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ITUFormStrings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DRANEVEX.ITUFormStrings", GetType(ITUFormStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Amount:.
        '''</summary>
        Friend Shared ReadOnly Property Amount() As String
            Get
                Return ResourceManager.GetString("Amount", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Check Balance.
        '''</summary>
        Friend Shared ReadOnly Property CheckBalance() As String
            Get
                Return ResourceManager.GetString("CheckBalance", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Declined!.
        '''</summary>
        Friend Shared ReadOnly Property Declined() As String
            Get
                Return ResourceManager.GetString("Declined", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to System configuration.
        '''</summary>
        Friend Shared ReadOnly Property PrintConfig() As String
            Get
                Return ResourceManager.GetString("PrintConfig", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Last Receipt.
        '''</summary>
        Friend Shared ReadOnly Property PrintLastReceipt() As String
            Get
                Return ResourceManager.GetString("PrintLastReceipt", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Stored reports.
        '''</summary>
        Friend Shared ReadOnly Property PrintStoredReports() As String
            Get
                Return ResourceManager.GetString("PrintStoredReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Reconciliation.
        '''</summary>
        Friend Shared ReadOnly Property Reconciliation() As String
            Get
                Return ResourceManager.GetString("Reconciliation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Refill.
        '''</summary>
        Friend Shared ReadOnly Property Refill() As String
            Get
                Return ResourceManager.GetString("Refill", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Refund?.
        '''</summary>
        Friend Shared ReadOnly Property Refund() As String
            Get
                Return ResourceManager.GetString("Refund", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Report (Last 3).
        '''</summary>
        Friend Shared ReadOnly Property ReportLastThree() As String
            Get
                Return ResourceManager.GetString("ReportLastThree", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Reversal?.
        '''</summary>
        Friend Shared ReadOnly Property Reversal() As String
            Get
                Return ResourceManager.GetString("Reversal", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Waiting for response....
        '''</summary>
        Friend Shared ReadOnly Property WaitingForITU() As String
            Get
                Return ResourceManager.GetString("WaitingForITU", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to XReport.
        '''</summary>
        Friend Shared ReadOnly Property XReport() As String
            Get
                Return ResourceManager.GetString("XReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ZReport?.
        '''</summary>
        Friend Shared ReadOnly Property ZReport() As String
            Get
                Return ResourceManager.GetString("ZReport", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
