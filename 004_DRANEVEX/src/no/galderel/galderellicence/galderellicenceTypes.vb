' The register/unregister answer and the completion delegates of the licence service proxy
' (GaldeRelLicence) that no other file of the reference holds.
Namespace no.galderel.galderellicence

    ''' <summary>
    ''' This one enumeration answers both registering and unregistering a power user, since the
    ''' completion arguments of both calls return it.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.licence-service.example/licence")>
    Public Enum RegisterAsPowerUserResult
        ''' <summary>
        ''' OK is 0, so an unset RegisterAsPowerUserResult reads as OK.
        ''' </summary>
        OK
        NoFreePowerUsers
        LicenceHasNoPowerUsers
        Problem
    End Enum

    Public Delegate Sub GetRelayServerInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetRelayServerInfoCompletedEventArgs)
    Public Delegate Sub GetAccoutingServerInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccoutingServerInfoCompletedEventArgs)
    Public Delegate Sub RegisterALTALIOStatisticsCompletedEventHandler(ByVal sender As Object, ByVal e As RegisterALTALIOStatisticsCompletedEventArgs)
    ''' <summary>
    ''' These four handlers take plain AsyncCompletedEventArgs: their operations have no Result to
    ''' read, only Error, Cancelled and UserState.
    ''' </summary>
    Public Delegate Sub RegisterALTALIOTimeCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub RegisterDIXCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub RegisterAltalioServiceCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub RegisterAltalioServicesCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

End Namespace
