Imports Jade.Services
Imports Jade.Services.Contracts

Namespace Global.Elixir.Services

    ''' <summary>
    ''' Calls the licence service through the host's service channel.
    ''' </summary>
    Public NotInheritable Class LicenseServerServiceClient
        Inherits ServiceClient(Of ILicenseServerService)
        Implements ILicenseServerService

        ''' <summary>
        ''' Each method passes its argument unchanged to the operation of the same name on Channel,
        ''' inherited from ServiceClient, and returns that operation's response as it is; this class
        ''' adds no checking, decoding or retrying of its own.
        ''' </summary>
        Public Function Generate(data As String) As ServiceResponse(Of ExportResponse) Implements ILicenseServerService.Generate
            Return Channel.Generate(data)
        End Function

        ''' <summary>
        ''' Release and Reserve carry no payload, so a caller learns their outcome only from the
        ''' ServiceResponse itself.
        ''' </summary>
        Public Function Release(data As String) As ServiceResponse Implements ILicenseServerService.Release
            Return Channel.Release(data)
        End Function

        Public Function Reserve(data As String) As ServiceResponse Implements ILicenseServerService.Reserve
            Return Channel.Reserve(data)
        End Function

        ''' <summary>
        ''' The parameter is named encoded here and data elsewhere, but it is forwarded exactly as
        ''' the other operations forward theirs.
        ''' </summary>
        Public Function Inquire(encoded As String) As ServiceResponse(Of String) Implements ILicenseServerService.Inquire
            Return Channel.Inquire(encoded)
        End Function

        Public Function Issue(data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Issue
            Return Channel.Issue(data)
        End Function

        Public Function Confirm(data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Confirm
            Return Channel.Confirm(data)
        End Function

        Public Function Statistics(data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Statistics
            Return Channel.Statistics(data)
        End Function

    End Class

End Namespace
