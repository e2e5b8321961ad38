' Stand-in for the play-by-e-mail service: the client of a game's server, which cannot be had.
' It keeps the values PbemInitializeWindowClass reads and writes; the Task_* calls are the
' server operations.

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

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>
    ''' True when a stored session token is still valid. The stand-in never logs in (its serial
    ''' check refuses every serial), so it never holds a token.
    ''' </summary>
    Public Function Has_ValidAuthToken() As Boolean
        Return False
    End Function

    Public Sub Task_Check_FQDN(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_Login(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_RegisterUser(ByVal status As Pbem3StatusClass, ByVal tname As String, ByVal tpassword As String, ByVal temail As String, ByVal tserial As String)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_ListPublicServerMessages(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_ListPrivateServerMessages(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_SetServerMessagesViewed(ByVal status As Pbem3StatusClass, ByVal messageIds As List(Of Integer))
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_GetMinimumGameVersion(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_ListInstances(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    ''' <summary>Uploads the turn file tfilepath of game tinstanceid, in one go or as a chunked upload.</summary>
    Public Sub Task_UploadInstanceFileIgougo(ByVal status As Pbem3StatusClass, ByVal tinstanceid As Integer, ByVal tfilepath As String, ByVal ttext As String, ByVal tgamefinished As Boolean, ByVal tendtype As Pbem3GameEndType, ByVal tvictorpbemplayerid As Integer, ByVal tround As Integer, ByVal tturn As Integer, ByVal tvictorylastround As Integer, ByVal tpbembasescenarionr As Integer)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub

    Public Sub Task_UploadNextInstanceFileIgougoChunk(ByVal status As Pbem3StatusClass)
        Throw New NotImplementedException() ' issue 12: play-by-e-mail stand-in
    End Sub
End Class
