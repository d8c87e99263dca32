' Completion delegates and answer codes of the SMS service proxy that no other file of the reference holds.
Namespace no.galderel.www

    ''' <summary>
    ''' Each handler receives its own operation's completion arguments; Send and SendV2 are separate
    ''' operations with separate handler and result types.
    ''' </summary>
    Public Delegate Sub CheckCountCompletedEventHandler(ByVal sender As Object, ByVal e As CheckCountCompletedEventArgs)
    Public Delegate Sub MakePaymentCompletedEventHandler(ByVal sender As Object, ByVal e As MakePaymentCompletedEventArgs)
    Public Delegate Sub GetValidRegexCompletedEventHandler(ByVal sender As Object, ByVal e As GetValidRegexCompletedEventArgs)
    Public Delegate Sub SendCompletedEventHandler(ByVal sender As Object, ByVal e As SendCompletedEventArgs)
    Public Delegate Sub CheckBatchStatusCompletedEventHandler(ByVal sender As Object, ByVal e As CheckBatchStatusCompletedEventArgs)
    Public Delegate Sub SendV2CompletedEventHandler(ByVal sender As Object, ByVal e As SendV2CompletedEventArgs)

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>
    Public Enum MakePaymentResultEnum
        ''' <summary>
        ''' OK is 0, the default, so a MakePaymentResultEnum field that was never assigned reads as
        ''' OK rather than Failed.
        ''' </summary>
        OK
        Failed
    End Enum

    ''' <summary>
    ''' The three result enumerations share the same members but are distinct types, so under Option
    ''' Strict a SendResultEnum value must be converted, not assigned, to a SendV2ResultEnum.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>
    Public Enum SendResultEnum
        OK
        Failed
    End Enum

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>
    Public Enum SendV2ResultEnum
        OK
        Failed
    End Enum

End Namespace
