Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports BriroBex.Communications
Imports Xunit

Public Class LibraryTests
    ' The README's example: an asynchronous receive that gathers text in sb.
    <Fact>
    Public Sub StateObjectGathersTheTextOfEachRead()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The client connects before AcceptSocket. The started listener's backlog holds the
        ' connection until then.
        Using client As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim state As New StateObject
            state.workSocket = listener.AcceptSocket()
            Dim done As New Threading.ManualResetEvent(False)
            ' The callback is declared first so the lambda can refer to itself when it re-arms.
            Dim receive As AsyncCallback = Nothing
            ' Each read appends its bytes and starts the next receive, so text split over several
            ' reads is all gathered. A read of 0 bytes is the end of stream from Shutdown and sets
            ' done.
            receive = Sub(ar)
                          Dim n As Integer = state.workSocket.EndReceive(ar)
                          If n = 0 Then done.Set() : Return
                          state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, n))
                          state.workSocket.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, receive, state)
                      End Sub
            state.workSocket.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, receive, state)
            client.Client.Send(Encoding.ASCII.GetBytes("hello "))
            client.Client.Send(Encoding.ASCII.GetBytes("world"))
            client.Client.Shutdown(SocketShutdown.Send)
            ' The 5-second limit stops the test from hanging if end of stream is never seen.
            Assert.True(done.WaitOne(5000))
            Assert.Equal("hello world", state.sb.ToString)
        End Using
        listener.Stop()
    End Sub
End Class
