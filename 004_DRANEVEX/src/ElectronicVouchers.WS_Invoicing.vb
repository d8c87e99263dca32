' Sets up a basic-authenticated REST client for an invoicing service and keeps the principal,
' commodity, external-system, company and division values given at construction.


Partial Public Class ElectronicVouchers

    Partial Public Class WS_Invoicing

        Private mExternalSystem As String = "PC"
        Private mPrincipalNumber As Integer = 74
        Private mCommodityNumberHigh As Integer = 100
        Private mCommodityNumberMiddle As Integer = 101
        Private mCompany As Integer = 1
        Private mDivision As Integer = 0

        Sub New(baseUrl As String, username As String, password As String, principalNumber As Integer, commodityNumberHigh As Integer, commodityNumberMiddle As Integer, externalSystem As String, company As Integer, division As Integer)

            Client = New RestSharp.RestClient(baseUrl)

            Client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(username, password)

            mPrincipalNumber = principalNumber
            mCommodityNumberHigh = commodityNumberHigh
            mCommodityNumberMiddle = commodityNumberMiddle

            ' Principal and commodity numbers are always replaced, but a blank externalSystem
            ' keeps "PC", and a company or division of 0 or below keeps the default; for
            ' example company 0 leaves mCompany at 1.
            If Not String.IsNullOrWhiteSpace(externalSystem) Then mExternalSystem = externalSystem
            If company > 0 Then mCompany = company
            If division > 0 Then mDivision = division

        End Sub

    End Class

End Class
