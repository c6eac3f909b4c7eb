' Stand-in for the Dropbox.Api SDK (not served by NuGet here): only the members the library calls, working on a local folder that plays the Dropbox account. Sign-in is not rebuilt.
' The Check, Auth and Users routes.
Imports System.IO

Namespace Dropbox.Api.Check
    Public Class EchoArg
        Public Sub New(query As String)
            Me.Query = query
        End Sub
        Public ReadOnly Property Query As String
    End Class

    Public Class EchoResult
        Public Property Result As String
    End Class

    Public Class CheckRoutes
        Private ReadOnly _client As DropboxClient
        Friend Sub New(client As DropboxClient)
            _client = client
        End Sub

        ''' <summary>Echoes the query back once the token is accepted.</summary>
        Public Function UserAsync(arg As EchoArg) As Task(Of EchoResult)
            _client.Authenticate()
            Return Task.FromResult(New EchoResult With {.Result = arg.Query})
        End Function
    End Class
End Namespace

Namespace Dropbox.Api.Auth
    Public Class AuthRoutes
        Private ReadOnly _client As DropboxClient
        Friend Sub New(client As DropboxClient)
            _client = client
        End Sub

        ''' <summary>Removes the client's token from tokens.txt.</summary>
        Public Function TokenRevokeAsync() As Task
            _client.Authenticate()
            File.WriteAllLines(Store.TokensFile(), Store.Tokens().Where(Function(t) t <> _client.Token))
            Return Task.CompletedTask
        End Function
    End Class
End Namespace

Namespace Dropbox.Api.Users
    Public Class BasicAccount
        Public Property AccountId As String
        Public Property Email As String
    End Class

    Public Class IndividualSpaceAllocation
        Public Property Allocated As ULong
    End Class

    Public Class TeamSpaceAllocation
        Public Property Allocated As ULong
        Public Property Used As ULong
    End Class

    Public Class SpaceAllocation
        Public Property IsIndividual As Boolean
        Public Property AsIndividual As UnionValue(Of IndividualSpaceAllocation)
        Public Property IsTeam As Boolean
        Public Property AsTeam As UnionValue(Of TeamSpaceAllocation)
    End Class

    Public Class SpaceUsage
        Public Property Used As ULong
        Public Property Allocation As SpaceAllocation
    End Class

    Public Class UsersRoutes
        Private ReadOnly _client As DropboxClient
        Friend Sub New(client As DropboxClient)
            _client = client
        End Sub

        ''' <summary>Looks the id up in accounts.txt (accountId TAB email).</summary>
        Public Function GetAccountAsync(accountId As String) As Task(Of BasicAccount)
            _client.Authenticate()
            Dim f = Path.Combine(Store.Root(), "accounts.txt")
            If File.Exists(f) Then
                For Each line In File.ReadAllLines(f)
                    Dim parts = line.Split(ControlChars.Tab)
                    If parts.Length >= 2 AndAlso parts(0).Trim() = accountId Then
                        Return Task.FromResult(New BasicAccount With {.AccountId = accountId, .Email = parts(1).Trim()})
                    End If
                Next
            End If
            ' The SDK throws ApiException of GetAccountError for an unknown id, while this stub
            ' throws ApiException of String.
            Throw New ApiException(Of String)("no_account", "no_account: " & accountId)
        End Function

        ''' <summary>Used is the total size of the account's files; the allocation is DROPBOX_STANDIN_QUOTA.</summary>
        Public Function GetSpaceUsageAsync() As Task(Of SpaceUsage)
            _client.Authenticate()
            Dim quota = Environment.GetEnvironmentVariable("DROPBOX_STANDIN_QUOTA")
            Dim used = Directory.GetFiles(Store.SubDir("files"), "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
            Dim alloc As New IndividualSpaceAllocation With {.Allocated = If(String.IsNullOrEmpty(quota), 2147483648UL, ULong.Parse(quota))}
            ' The allocation is always individual here and IsTeam is never set, unlike the
            ' service, which reports a team allocation for team members.
            Return Task.FromResult(New SpaceUsage With {.Used = CULng(used),
                .Allocation = New SpaceAllocation With {.IsIndividual = True, .AsIndividual = New UnionValue(Of IndividualSpaceAllocation)(alloc)}})
        End Function
    End Class
End Namespace
