Imports Jade.Services
Imports Jade.Services.Contracts

Namespace Global.Elixir.Services

    ''' <summary>
    ''' The licence service's operations. Each takes an encoded ElixirData.
    ''' </summary>
    Public Interface ILicenseServerService

        ''' <summary>
        ''' Generate alone answers with an ExportResponse, Release and Reserve answer with a bare
        ''' ServiceResponse, and the other four carry a string, which the tests read from the
        ''' Content element of the decoded result.
        ''' </summary>
        Function Generate(data As String) As ServiceResponse(Of ExportResponse)

        Function Release(data As String) As ServiceResponse

        Function Reserve(data As String) As ServiceResponse

        Function Inquire(encoded As String) As ServiceResponse(Of String)

        Function Issue(data As String) As ServiceResponse(Of String)

        Function Confirm(data As String) As ServiceResponse(Of String)

        Function Statistics(data As String) As ServiceResponse(Of String)

    End Interface

End Namespace
