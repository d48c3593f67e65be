Imports Azure.Core
Imports Azure.Identity
Imports Microsoft.Graph

Module modAuth

    Private result As New List(Of Structur.AppointmentType)

    ''' <summary>
    ''' Get a Microsoft Graph client using the selected authentication mode.
    ''' </summary>
    ''' <param name="scopes">Scopes requested to access a protected API (for delegated auth).</param>
    ''' <returns>A <see cref="GraphServiceClient" /> for the selected authentication mode.</returns>
    Public Function GetGraphServiceClient(ByVal scopes() As String) As GraphServiceClient

        Dim graphClient As GraphServiceClient


        ' Only AuthMode 0 builds a client, using app-only client-secret credentials from Settings.
        ' Any other value throws NotImplementedException, which callers must handle because no
        ' client is returned.
        Select Case Settings.AuthMode

            Case 0
                Dim clientSecretCredential As New ClientSecretCredential(Settings.TenantID, Settings.ClientID, Settings.ClientSecret)
                ' The caller's scopes array is passed through unchanged to the client, and the base
                ' URL comes from tidplan.ini.
                graphClient = New GraphServiceClient(clientSecretCredential, scopes, gsGraphURL)

            Case Else
                Throw New NotImplementedException($"AuthMode {Settings.AuthMode} not implemented.")

        End Select

        Return graphClient
    End Function

End Module

'Alternativ
Module modAuth2

    ''' <summary>
    ''' These module fields are filled from Settings when modAuth2 is first accessed. Settings must
    ''' already be loaded by then, and later changes to Settings are not picked up.
    ''' </summary>
    Dim tenantId = Settings.TenantID
    Dim clientId = Settings.ClientID
    Dim clientSecret = Settings.ClientSecret


    ''' <summary>
    ''' The .default scope requests the application permissions granted to the app registration,
    ''' which the client-credential flow requires.
    ''' </summary>
    Dim scopes As String() = New String() {"https://graph.microsoft.com/.default"}

    ' Konfigurera autentiseringsuppgifterna med klient-ID och klienthemlighet
    Dim credential = New ClientSecretCredential(tenantId, clientId, clientSecret)

    Dim graphClient As New GraphServiceClient(credential, scopes)

End Module
