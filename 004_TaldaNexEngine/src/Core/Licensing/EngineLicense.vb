Imports System.Reflection
Imports Prilerio.Licensing

Namespace Core.Licensing

    ''' Thrown by EngineLicense.RequireReleaseLicense() when building a release
    '''     package needs an active licence and no valid entitlement is present.
    Public Class LicenseRequiredException
        Inherits InvalidOperationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' Central license facade for the TaldaNex Engine runtime. Running the engine
    '''     is free; building a release game package requires an active licence
    '''     (see RequireReleaseLicense).
    Public Module EngineLicense

        Public Const StoreUrl As String = "https://studio.example/"

        Private Const ServerUrl As String = "https://studio.example"

        Private Const PublicKey As String = "BMh8+fBAE04yedN63T9PA+zOmO1BmekoDIUy+S9H7LvYLp2fdOv4RseoTqQV6uxVU5fER0aXBOTV9SrRD5ikuO0="
        Private Const ProductId As Integer = 111
        Private Const AppId As String = "YOUR_APP_ID"

        ''' <summary>
        ''' ExecutionAndPublication makes sure only one LicenseClient is ever built, even when
        ''' several threads read Client for the first time together. The client is not built until
        ''' first use.
        ''' </summary>
        Private ReadOnly _client As New Lazy(Of LicenseClient)(AddressOf CreateClient, Threading.LazyThreadSafetyMode.ExecutionAndPublication)

        ''' Shared license client.
        Public ReadOnly Property Client As LicenseClient
            Get
                Return _client.Value
            End Get
        End Property

        ''' True when this engine install is currently licensed.
        Public ReadOnly Property IsLicensed As Boolean
            Get
                Return Client.Status.IsLicensed
            End Get
        End Property

        Private Function CreateClient() As LicenseClient
            Dim asm = GetType(EngineLicense).Assembly
            ' The version falls back from the informational version to the assembly version, then
            ' to an empty string, so AppVersion is never Nothing.
            Dim version = If(If(asm.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute)()?.InformationalVersion,
                                asm.GetName().Version?.ToString()), "")
            Return New LicenseClient(New LicenseOptions With {
                .ServerUrl = ServerUrl,
                .PublicKey = PublicKey,
                .ProductIds = New List(Of Integer) From {ProductId},
                .AppId = AppId,
                .AppVersion = version
            })
        End Function

        ''' Starts engine startup validation/activation in the background.
        Public Function StartupCheckAsync(Optional cancellationToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of LicenseStatus)
            Return Client.StartupCheckAsync(cancellationToken)
        End Function

        ''' Throws a LicenseRequiredException unless this install has an active
        '''     entitlement. Uses the last-known offline status; when that status is
        '''     expired and a refresh is due, it re-validates once, falling back to the
        '''     client's current status if the check fails.
        Public Sub RequireReleaseLicense()
            Dim status = Client.CheckOffline()
            ' Only an Expired status with a refresh due triggers an online check. Any other
            ' unlicensed state fails straight from the offline result.
            If status.State = LicenseState.Expired AndAlso Client.IsRefreshDue Then
                Try
                    ' This blocks the caller until the check finishes, because this Sub has no
                    ' asynchronous path.
                    status = Client.StartupCheckAsync(Nothing).GetAwaiter().GetResult()
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    status = Client.Status
                End Try
            End If
            If Not status.IsLicensed Then
                Throw New LicenseRequiredException(
                    $"Building a release game package requires an active TaldaNex licence. {status.Message} Activate a licence key from {StoreUrl} — you can still edit and play-test without one.")
            End If
        End Sub

    End Module

End Namespace
