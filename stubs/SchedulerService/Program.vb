' Stand-in for the scheduler service that runs on each machine, which is another program. It listens
' on 127.0.0.1 only, at the port on its command line, and answers ComServiceItem's protocol, one line
' a request, as a service that has a scheduler; it prints each command it takes.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Module Program
	''' <summary>The ComputerService flag IsService: this stand-in reports itself as a service.</summary>
	Private Const cIsService As Integer = 1
	Private ReadOnly m_CommandTypes() As String = {"ReloadSetup"}

	Public Sub Main(Args As String())
		Dim tListener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))

		tListener.Start()
		Console.WriteLine("Scheduler service stand-in listening on " & tListener.LocalEndpoint.ToString())
		Serve(tListener)
	End Sub

	''' <summary>
	''' Takes connections on Listener until it stops, each answered on a task of its own.
	''' </summary>
	Public Sub Serve(Listener As TcpListener)
		Do
			Dim tClient As TcpClient = Listener.AcceptTcpClient()
			Task.Run(Sub() Answer(tClient))
		Loop
	End Sub

	Private Sub Answer(Client As TcpClient)
		Using Client
			Dim tReader As New StreamReader(Client.GetStream())
			Dim tWriter As New StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
			Dim tLine As String = tReader.ReadLine()

			Do While tLine IsNot Nothing
				Console.WriteLine(tLine)
				If tLine = "STATUS" Then
					tWriter.WriteLine($"OK {cIsService} 1")
				ElseIf tLine.StartsWith("COMMAND ") AndAlso m_CommandTypes.Contains(tLine.Substring(8)) Then
					tWriter.WriteLine("OK")
				Else
					tWriter.WriteLine("ERROR Unknown request: " & tLine)
				End If
				tLine = tReader.ReadLine()
			Loop
		End Using
	End Sub
End Module
