' Stand-in for the play-by-e-mail service: the client of a game's server, which cannot be had.
' It keeps the values PbemInitializeWindowClass reads and writes; the Task_* calls are the
' server operations, carried out on the stand-in's own data. No socket is opened.

''' <summary>
''' The play-by-e-mail client as PbemInitializeWindowClass uses it. Every Task_* runs at once and
''' reports through the Pbem3StatusClass it is given (errorOccured, errorString, logList).
''' </summary>
Public Class Pbem3Class
    Public game As GameClass

    ' Session: userId > 0 when logged in.
    Public VAR_userId As Integer
    Public VAR_username As String = ""
    ' True once the server address is known (Task_Check_FQDN).
    Public VAR_GotDomain As Boolean

    ' Credentials the window writes before Task_Login / after Task_RegisterUser.
    Public VAR_LoginName As String = ""
    Public VAR_LoginPassword As String = ""
    Public VAR_SerialCode As String = ""

    ' Error number of the last server call.
    Public VAR_LastPBEMErrorCode As Integer

    Public VAR_PublicServerMessages As List(Of Pbem3ServerMessageClass) = New List(Of Pbem3ServerMessageClass)
    Public VAR_PrivateServerMessages As List(Of Pbem3ServerMessageClass) = New List(Of Pbem3ServerMessageClass)
    Public VAR_MinimumGameVersion As Decimal

    ' Used when Data.PbemGameID is 0.
    Public VAR_LastDownloadedInstanceID As Integer

    ' A turn file sent in chunks: active after Task_UploadInstanceFileIgougo started it, complete
    ' after the last Task_UploadNextInstanceFileIgougoChunk.
    Public VAR_ChunkUploadActive As Boolean
    Public VAR_ChunkUploadComplete As Boolean
    Public VAR_ChunkUploadChunksTotal As Integer
    Public VAR_ChunkUploadNextChunkNum As Integer

    ' The stand-in's own data: the server address (a setting that points at this machine), the
    ' messages and the minimum version it hands out. It holds no accounts and no running games.
    Public ServerAddress As String
    Public ServerPublicMessages As List(Of Pbem3ServerMessageClass) = New List(Of Pbem3ServerMessageClass)
    Public ServerPrivateMessages As List(Of Pbem3ServerMessageClass) = New List(Of Pbem3ServerMessageClass)
    Public ServerMinimumGameVersion As Decimal = 1D

    Private Const ErrorNoServer As Integer = 1
    ' One of the codes the window counts as serial-related; it keeps the user on the login page.
    Private Const ErrorSerialRefused As Integer = 2
    Private Const ErrorNotLoggedIn As Integer = 12
    Private Const ErrorNoSuchGame As Integer = 13

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        ServerAddress = game.EditObj.PbemServer
        ' One line, no subject: the message popup has room for three lines above its button.
        Dim msg As New Pbem3ServerMessageClass
        msg.MessageID = 1
        msg.MessageText = "This copy has no play-by-e-mail server; its stand-in refuses every serial."
        ServerPublicMessages.Add(msg)
    End Sub

    ''' <summary>
    ''' True when a stored session token is still valid. The stand-in never logs in (its serial
    ''' check refuses every serial), so it never holds a token.
    ''' </summary>
    Public Function Has_ValidAuthToken() As Boolean
        Return False
    End Function

    Private Sub SetError(ByVal status As Pbem3StatusClass, ByVal code As Integer, ByVal text As String)
        VAR_LastPBEMErrorCode = code
        status.errorOccured = True
        status.errorString = text
    End Sub

    Private Function CheckDomain(ByVal status As Pbem3StatusClass, ByVal context As String) As Boolean
        If VAR_GotDomain Then Return True
        SetError(status, ErrorNoServer, context & ": error #" & ErrorNoServer & ": the server address is not known.")
        Return False
    End Function

    Private Function CheckLoggedIn(ByVal status As Pbem3StatusClass, ByVal context As String) As Boolean
        If Not CheckDomain(status, context) Then Return False
        If VAR_userId > 0 Then Return True
        SetError(status, ErrorNotLoggedIn, context & ": error #" & ErrorNotLoggedIn & ": not logged in.")
        Return False
    End Function

    Public Sub Task_Check_FQDN(ByVal status As Pbem3StatusClass)
        status.logList.Add("Looking up the server address " & ServerAddress & ".")
        If IsNothing(ServerAddress) OrElse Uri.CheckHostName(ServerAddress.Trim) = UriHostNameType.Unknown Then
            VAR_GotDomain = False
            SetError(status, ErrorNoServer, "Server address: error #" & ErrorNoServer & ": '" & ServerAddress & "' is no host name.")
            Exit Sub
        End If
        VAR_GotDomain = True
        VAR_LastPBEMErrorCode = 0
        status.logList.Add("Server address: " & ServerAddress.Trim)
    End Sub

    Public Sub Task_Login(ByVal status As Pbem3StatusClass)
        If Not CheckDomain(status, "Login") Then Exit Sub
        status.logList.Add("Logging in as " & VAR_LoginName & ".")
        ' The serial check is a licence check: no serial passes it.
        VAR_userId = 0
        VAR_username = ""
        SetError(status, ErrorSerialRefused, "Serial check: error #" & ErrorSerialRefused & ": the serial number was refused; this server accepts none.")
    End Sub

    Public Sub Task_RegisterUser(ByVal status As Pbem3StatusClass, ByVal tname As String, ByVal tpassword As String, ByVal temail As String, ByVal tserial As String)
        If Not CheckDomain(status, "Registration") Then Exit Sub
        status.logList.Add("Registering " & tname & ".")
        ' The serial check is a licence check: no serial passes it.
        SetError(status, ErrorSerialRefused, "Registration: error #" & ErrorSerialRefused & ": the serial number was refused; this server accepts none.")
    End Sub

    Public Sub Task_ListPublicServerMessages(ByVal status As Pbem3StatusClass)
        If Not CheckDomain(status, "Public messages") Then Exit Sub
        VAR_PublicServerMessages = New List(Of Pbem3ServerMessageClass)(ServerPublicMessages)
        VAR_LastPBEMErrorCode = 0
        status.logList.Add("Public messages: " & VAR_PublicServerMessages.Count)
    End Sub

    Public Sub Task_ListPrivateServerMessages(ByVal status As Pbem3StatusClass)
        If Not CheckLoggedIn(status, "Private messages") Then Exit Sub
        VAR_PrivateServerMessages = New List(Of Pbem3ServerMessageClass)(ServerPrivateMessages)
        VAR_LastPBEMErrorCode = 0
        status.logList.Add("Private messages: " & VAR_PrivateServerMessages.Count)
    End Sub

    Public Sub Task_SetServerMessagesViewed(ByVal status As Pbem3StatusClass, ByVal messageIds As List(Of Integer))
        If Not CheckLoggedIn(status, "Messages viewed") Then Exit Sub
        For Each msg As Pbem3ServerMessageClass In ServerPrivateMessages
            If messageIds.Contains(msg.MessageID) Then msg.Viewed = True
        Next
        VAR_LastPBEMErrorCode = 0
    End Sub

    Public Sub Task_GetMinimumGameVersion(ByVal status As Pbem3StatusClass)
        If Not CheckDomain(status, "Minimum version") Then Exit Sub
        VAR_MinimumGameVersion = ServerMinimumGameVersion
        VAR_LastPBEMErrorCode = 0
    End Sub

    ''' <summary>The stand-in holds no running games, so the list is always empty.</summary>
    Public Sub Task_ListInstances(ByVal status As Pbem3StatusClass)
        If Not CheckLoggedIn(status, "Running games") Then Exit Sub
        VAR_LastPBEMErrorCode = 0
        status.logList.Add("Running games: 0")
    End Sub

    ''' <summary>Uploads the turn file tfilepath of game tinstanceid, in one go or as a chunked upload.</summary>
    Public Sub Task_UploadInstanceFileIgougo(ByVal status As Pbem3StatusClass, ByVal tinstanceid As Integer, ByVal tfilepath As String, ByVal ttext As String, ByVal tgamefinished As Boolean, ByVal tendtype As Pbem3GameEndType, ByVal tvictorpbemplayerid As Integer, ByVal tround As Integer, ByVal tturn As Integer, ByVal tvictorylastround As Integer, ByVal tpbembasescenarionr As Integer)
        VAR_ChunkUploadActive = False
        VAR_ChunkUploadComplete = False
        If Not CheckLoggedIn(status, "Upload") Then Exit Sub
        SetError(status, ErrorNoSuchGame, "Upload: error #" & ErrorNoSuchGame & ": game " & tinstanceid & " is not on this server.")
    End Sub

    Public Sub Task_UploadNextInstanceFileIgougoChunk(ByVal status As Pbem3StatusClass)
        If Not CheckLoggedIn(status, "Upload") Then Exit Sub
        If Not VAR_ChunkUploadActive Then
            SetError(status, ErrorNoSuchGame, "Upload: error #" & ErrorNoSuchGame & ": no upload was started.")
        End If
    End Sub
End Class
