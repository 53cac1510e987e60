Option Explicit On
Option Strict On
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

''' <summary>
''' A TCP client exchanging newline-terminated UTF-8 text lines with the server.
''' </summary>
Public Class Online
    Private Port As Integer
    Private IP As String
    Private tcp As TcpClient
    Private ns As NetworkStream
    Private enc As Encoding = Encoding.UTF8


    ''' <summary>
    ''' The file's first line is the host. The second holds "/"-separated ports.
    ''' </summary>
    Sub New(ByVal File As String, ByVal player As Integer)
        Using sr As New StreamReader(File)
            'ファイル内容
            IP = sr.ReadLine
            Dim ports As String = sr.ReadLine
            ' Player 1 uses the first port, and player 2 the second. For example, with
            ' "5000/5001", player 2 connects to 5001.
            Port = CInt(ports.Split("/"c)(player - 1))
        End Using
        tcp = New TcpClient(IP, Port)
        ns = tcp.GetStream
    End Sub

    Public Sub Close()
        tcp.Close()
        ns.Close()
    End Sub

    Public Sub SendMessage(ByVal msg As String)
        ' A line feed marks the end of each message, which GetMessage relies on.
        Dim sendBytes As Byte() = enc.GetBytes(msg + vbLf)
        ns.Write(sendBytes, 0, sendBytes.Length)
    End Sub

    ''' <summary>
    ''' Reads bytes until a line feed, then decodes the collected bytes as UTF-8. Blocks until a
    ''' full line arrives.
    ''' </summary>
    Public Function GetMessage() As String
        Using line As New MemoryStream
            Dim b As Integer = ns.ReadByte
            While b <> 10
                ' ReadByte returns -1 when the stream has ended, and Nothing is returned.
                If b = -1 Then Return Nothing
                line.WriteByte(CByte(b))
                b = ns.ReadByte
            End While
            Return enc.GetString(line.ToArray)
        End Using
    End Function

End Class
