' Implements the license server's session operations: each public function decodes an encoded
' ElixirData payload, resolves the instance it names and then that instance's client, and does its
' environment work inside a SyncLock on the client's Lock object. Environments move between
' reserved and released states, and reserving one counts against the instance's environment limit.
' Generate and Issue build the licenses for an environment through LicenseFactory and return them
' encoded, Generate as a file in the shared folder and Issue inline. Lookup failures become
' ServiceException codes 3 (decode), 4 (client), 5 (instance), 7 (environment) and 8 (released).
Imports System.IO
Imports System.Text
Imports Elixir.Services
Imports Jade.Server.Services
Imports Jade.Services
Imports Jade.Services.Contracts
Imports ProspectDirector.Core.Elixir
Imports ProspectDirector.Core.Settings

Namespace Services

    Friend NotInheritable Class LicenseServerService
        Inherits ServiceHost(Of ILicenseServerService, LicenseServerService)
        Implements ILicenseServerService

#Region "Methods"

        <SessionOperation>
        Friend Function Generate(<NotLogged> data As String) As ServiceResponse(Of ExportResponse) Implements ILicenseServerService.Generate

            ' Called first in every operation, ahead of decoding; its return value is discarded.
            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            Dim licenses As ElixirLicenseCollection

            ' Lock Client
            SyncLock client.Lock

                ' Get Environment
                Dim env As EnvironmentData = GetEnvironment(instance, edata)
                If env Is Nothing Then
                    ' A first download creates and reserves the environment, so CreateEnvironment
                    ' may throw when the instance's limit is already reached.
                    env = CreateEnvironment(client, instance, edata)
                Else
                    If env.Released Then
                        Throw New ServiceException(8,
                                                   "Licenses cannot be downloaded: Licenses have not been reserved.")
                    End If
                End If

                ' Licenses are built inside the lock so they match the environment state just
                ' checked or created.
                licenses = CreateLicenses(client, instance, env)

            End SyncLock

            ' The file is written after the lock is released; each call gets a new GUID name (for
            ' example "3f2a….licx"), so concurrent downloads never write to the same path.
            Dim folder As String = SystemSetting.GetSharedFolder
            Dim name As String = String.Format("{0}.licx", Guid.NewGuid)
            Dim filePath As String = Path.Combine(folder, name)

            ' Write To Encoded Licenses
            File.WriteAllText(filePath, licenses.Encode(), Encoding.UTF8)

            ' Create Response
            Dim response As New ExportResponse With {
                .FileName = "licenses.licx",
                .FilePath = filePath,
                .MimeType = "application/octet-stream"
            }

            Return New ServiceResponse(Of ExportResponse)(response)

        End Function

        <SessionOperation>
        Friend Function Release(data As String) As ServiceResponse Implements ILicenseServerService.Release

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            SyncLock client.Lock

                Dim env As EnvironmentData = GetEnvironment(instance, edata)

                ' A missing environment is not an error here: the call still returns OK.
                If env IsNot Nothing Then
                    ' Releasing an already released environment is skipped, so the instance's
                    ' reserved count is decremented at most once per reservation.
                    If Not env.Released Then
                        env.Release()
                        instance.ReleaseEnvironment()
                    End If

                    ' This log line runs even when the environment was already released.
                    If Log.IsDebugEnabled Then
                        Log.DebugFormat("Released Environment: {0}", env.EntityName)
                    End If
                End If

            End SyncLock

            Return ServiceResponse.OK

        End Function

        <SessionOperation>
        Friend Function Reserve(data As String) As ServiceResponse Implements ILicenseServerService.Reserve

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            SyncLock client.Lock

                Dim env As EnvironmentData = GetEnvironment(instance, edata)

                ' An existing environment that is not released needs no change, so repeating
                ' Reserve on it does nothing.
                If env Is Nothing Then
                    ' Create New Environment
                    CreateEnvironment(client, instance, edata)

                ElseIf env.Released Then
                    ' Check License Limit
                    instance.CheckLimitReached()

                    ' Reserve Environment
                    instance.ReserveEnvironment()
                    env.Reserve()

                End If

            End SyncLock

            Return ServiceResponse.OK

        End Function

        <SessionOperation>
        Friend Function Inquire(<NotLogged> encoded As String) As ServiceResponse(Of String) Implements ILicenseServerService.Inquire

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(encoded)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            ' Create Response
            Dim value As New ElixirResult

            SyncLock client.Lock

                Dim env As EnvironmentData = GetEnvironment(instance, edata)
                ' A missing environment only adds a warning; Nothing is still passed to
                ' instance.Inquire below.
                If env Is Nothing Then
                    value.AddWarning("Environment not found.")
                End If

                ' The inquiry result is converted to text and carried inside the encoded
                ' ElixirResult, not returned directly.
                value.Content = instance.Inquire(env).ToString()

            End SyncLock

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Inquire state = {0}", value.Content)
            End If

            Return New ServiceResponse(Of String)(value.Encode())

        End Function

        <SessionOperation>
        Friend Function Issue(<NotLogged> data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Issue

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            ' Create Response
            Dim value As New ElixirResult

            SyncLock client.Lock

                ' Get Environment
                Dim env As EnvironmentData = GetEnvironment(instance, edata)
                ' Unlike Generate and Reserve, a full instance does not throw here: the warning is
                ' added and env stays Nothing.
                If env Is Nothing Then

                    ' Limit Reached?
                    If instance.IsLimitReached Then
                        value.AddWarning("Environment limit reached.")
                    Else
                        ' Create New Environment
                        env = CreateEnvironment(client, instance, edata)

                    End If
                End If

                ' Create New Licenses
                Dim licenses As ElixirLicenseCollection = CreateLicenses(client, instance, env)

                value.Content = licenses.Encode

            End SyncLock

            Return New ServiceResponse(Of String)(value.Encode)

        End Function

        <SessionOperation>
        Friend Function Confirm(<NotLogged> data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Confirm

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            ' Create Response
            Dim value As New ElixirResult

            SyncLock client.Lock

                Dim env As EnvironmentData = GetEnvironment(instance, edata)
                ' Confirm needs an existing environment; it does not check whether that
                ' environment is released.
                If env Is Nothing Then
                    Throw New ServiceException(7, "Environment not found.")
                End If

                ' Records the local server time of confirmation and persists it immediately.
                env.LicensesConfirmed = DateTime.Now
                env.Save()

            End SyncLock

            ' Success is signalled by an empty encoded ElixirResult with no content or warnings.
            Return New ServiceResponse(Of String)(value.Encode)

        End Function

        <SessionOperation>
        Friend Function Statistics(<NotLogged> data As String) As ServiceResponse(Of String) Implements ILicenseServerService.Statistics

            ElixirServer.GetPlugin()

            ' Decode ElixirData
            Dim edata As ElixirData = Decode(data)

            ' Load Instance
            Dim instance As InstanceData = GetInstance(edata)

            ' Load Client
            Dim client As ClientData = GetClient(instance)

            ' Create Response
            Dim value As New ElixirResult

            SyncLock client.Lock

                ' Get Environment
                Dim env As EnvironmentData = GetEnvironment(instance, edata)
                ' Statistics are stored only for a reserved environment; the other two cases just
                ' return a warning and still succeed.
                If env Is Nothing Then
                    value.AddWarning("Environment not found.")

                ElseIf env.Released Then
                    value.AddWarning("Environment has been released.")
                Else
                    ' Update Environment Statistics
                    StatisticsData.Update(env, edata.Statistics)
                End If

            End SyncLock


            Return New ServiceResponse(Of String)(value.Encode())

        End Function

#End Region

#Region "Members"

        ' Create New Environment
        Private Shared Function CreateEnvironment(
                client As ClientData,
                instance As InstanceData,
                edata As ElixirData
        ) As EnvironmentData

            ' Check License Limit
            instance.CheckLimitReached()

            ' Create New Environment
            Dim env As EnvironmentData = EnvironmentData.Create(client, instance, edata)

            ' Reserve Environment
            instance.ReserveEnvironment()

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Created Environment: {0}", env.EntityName)
            End If

            Return env

        End Function

        ' Create Licenses
        Private Shared Function CreateLicenses(client As ClientData,
                                               instance As InstanceData,
                                               env As EnvironmentData) As ElixirLicenseCollection

            Dim value As New ElixirLicenseCollection
            If env Is Nothing Then Return value

            For Each ldata As LicenseData In instance.LoadLicenses

                ' Find Product
                If ldata.GetProduct IsNot Nothing Then

                    ' Create Encoded License
                    Dim licence As ElixirLicense =
                        LicenseFactory.Create(client, instance, env, ldata)

                    If licence IsNot Nothing Then
                        value.Add(licence)
                    End If

                End If

            Next

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Found {0} licenses.", value.Count)
            End If

            Return value

        End Function

        ' Decode ElixirData
        Private Shared Function Decode(encoded As String) As ElixirData

            Try
                ' LogData returns its argument unchanged, which lets it wrap the decode call.
                Return LogData(ElixirData.Decode(encoded))

            Catch ex As Exception

                Log.Warn("Failed to decode ElixirData.", ex)
                Throw New ServiceException(3, ex.Message)

            End Try

        End Function

        ' Get Client
        Private Shared Function GetClient(instance As InstanceData) As ClientData

            ' The client is found from the instance rather than from the payload's ClientID.
            Dim value As ClientData = ClientData.Load(instance)
            If value Is Nothing Then
                Throw New ServiceException(4, "Client not found.")
            End If

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Client: {0}", value.EntityName)
            End If

            Return value

        End Function

        ' Get Instance
        Private Shared Function GetInstance(edata As ElixirData) As InstanceData

            Dim value As InstanceData = InstanceData.Find(edata.InstanceID)
            If value Is Nothing Then
                Throw New ServiceException(5, "Instance not found.")
            End If

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Instance: {0}", value.EntityName)
            End If

            Return value
        End Function

        ' Find Environment
        Private Shared Function GetEnvironment(instance As InstanceData, edata As ElixirData) As EnvironmentData

            ' Returns Nothing instead of throwing, leaving each operation to decide whether a
            ' missing environment is a warning, an error or a reason to create one.
            Dim value As EnvironmentData = EnvironmentData.Find(instance, edata)
            If value Is Nothing Then
                Return Nothing
            End If

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Environment: {0}", value.EntityName)
            End If

            Return value

        End Function

        ''' <summary>
        ''' Writes the decoded payload fields only when trace logging is enabled; statistics are
        ''' logged only when present.
        ''' </summary>
        Private Shared Function LogData(data As ElixirData) As ElixirData

            If Log.IsTraceEnabled Then
                Log.TraceFormat("ClientID = {0}", data.ClientID)
                Log.TraceFormat("InstanceID = {0}", data.InstanceID)
                Log.TraceFormat("ApplicationName = {0}", data.ApplicationName)
                Log.TraceFormat("DatabaseHost = {0}", data.DatabaseHost)
                Log.TraceFormat("DatabaseName = {0}", data.DatabaseName)
                Log.TraceFormat("ServerHost = {0}", data.ServerHost)

                If data.Statistics IsNot Nothing Then
                    LogStatistics(data.Statistics)
                End If
            End If

            Return data

        End Function

        ''' <summary>
        ''' Called only from LogData, so it runs at trace level; it reads Logins and Plugins without
        ''' checking them for Nothing.
        ''' </summary>
        Private Shared Sub LogStatistics(data As ElixirStatistics)

            Log.TraceFormat("PlatformVersion = {0}", data.PlatformVersion)
            Log.TraceFormat("ApplicationName = {0}", data.ApplicationName)
            Log.TraceFormat("ApplicationURL = {0}", data.ApplicationURL)
            Log.TraceFormat("ApplicationPath = {0}", data.ApplicationPath)
            Log.TraceFormat("RepositoryPath = {0}", data.RepositoryPath)
            Log.TraceFormat("WorkDirectory = {0}", data.WorkDirectory)
            Log.TraceFormat("ServerHostCPU = {0}", data.ServerHostCPU)
            Log.TraceFormat("ServerHostMemory = {0}", data.ServerHostMemory)
            Log.TraceFormat("ServerHostVersion = {0}", data.ServerHostVersion)
            Log.TraceFormat("SQLServerVersion = {0}", data.SQLServerVersion)
            Log.TraceFormat("FullUserCount = {0}", data.FullUserCount)
            Log.TraceFormat("ReadOnlyUserCount = {0}", data.ReadOnlyUserCount)
            Log.TraceFormat("Logins = {0}", data.Logins.Count)

            ' Each plugin is logged as its name followed by "v" and its version, for example
            ' "Reports v2".
            For Each plugin As ElixirPluginData In data.Plugins
                Log.TraceFormat("{0} v{1}", plugin.Name, plugin.Version)
            Next

        End Sub

#End Region

    End Class

End Namespace
