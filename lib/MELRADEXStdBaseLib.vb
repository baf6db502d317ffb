Imports System.IO

Namespace MELRADEXStdBaseLib

	''' <summary>
	''' What every part of the program shares: which program runs, the entry depth of its functions,
	''' its last error and its log.
	''' </summary>
	Public Class MELRADEXBase
		Public Const DBDateZero As Date = #1/1/1900#

		Public Enum ProductIds
			BKW
			MFT
			ContegoServer
			GPAutoSaveServer
			EMailServer
			NotificationServer
		End Enum

		Public Enum ProductCategories
			SureSyncMFT
			SureSync_Endpoint
			SyncLockStatus
			SyncLockStatus_Client
		End Enum

		Public Enum MELRADEXProgramIds
			MELRADEXClientConfig
			Studio
		End Enum

		Private m_EntryDepth As Integer

		Public Property MELRADEXProgramId As MELRADEXProgramIds
		Public Property IsMFT As Boolean
		Public Property LogTaskId As Integer
		Public Property MELRADEXErr_Description As String = ""
		Public ReadOnly Property cMELRADEXLog As New MELRADEXLog

		''' <summary>
		''' Enters the function Name: returns its entry depth, which MELRADEXExit takes back, and logs
		''' the entry while the log is active.
		''' </summary>
		Public Function MELRADEXEnter(Name As String) As Integer
			m_EntryDepth += 1
			If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(New String(" "c, m_EntryDepth) & "> " & Name, False)
			Return m_EntryDepth
		End Function

		Public Sub MELRADEXExit(Entry As Integer)
			If Entry > 0 Then m_EntryDepth = Entry - 1
		End Sub

		''' <summary>
		''' Records an error: the message of Ex (else ErrSource) becomes MELRADEXErr_Description, and
		''' the error goes to the log.
		''' </summary>
		Public Sub MELRADEX_ErrAttach(ErrNumber As Integer, ErrSource As String, Notify As Boolean, ErrLine As Integer, IsFatal As Boolean, Param1 As Integer, Param2 As Integer, Ex As Exception, ErrContext As String)
			MELRADEXErr_Description = If(Ex Is Nothing, ErrSource, MELRADEXException.MELRADEX_ExceptionMessage(Ex))
			cMELRADEXLog.InsertMsg($"Error {ErrNumber} {ErrSource} {ErrContext}: {MELRADEXErr_Description}", True)
		End Sub

		Public Function MELRADEX_GetDirFromPath(FilePath As String) As String
			Return Path.GetDirectoryName(FilePath)
		End Function
	End Class

	''' <summary>
	''' The log: one line a message, appended to LogFile; inactive while LogFile is empty.
	''' </summary>
	Public Class MELRADEXLog
		Public Property LogFile As String = ""

		Public ReadOnly Property LogIsActive As Boolean
			Get
				Return LogFile <> ""
			End Get
		End Property

		''' <summary>
		''' Appends Msg, after the time when TimeStamp is set. Every line is written through at once,
		''' so Flush asks for nothing more.
		''' </summary>
		Public Sub InsertMsg(Msg As String, TimeStamp As Boolean, Optional Flush As Boolean = False)
			If Not LogIsActive Then Return
			SyncLock Me
				File.AppendAllText(LogFile, If(TimeStamp, Now.ToString("yyyy-MM-dd HH:mm:ss.fff "), "") & Msg & vbCrLf)
			End SyncLock
		End Sub
	End Class

	Public Module MELRADEXGlobals
		Public cMELRADEX As New MELRADEXBase
		Private ReadOnly m_Messages As New Lazy(Of Dictionary(Of Integer, String))(AddressOf LoadMessages)

		''' <summary>
		''' The text of message Number from the message table, with Values filled into {0}, {1}….
		''' </summary>
		Public Function MELRADEX_Msg(Number As Integer, ParamArray Values() As Object) As String
			Dim tText As String = m_Messages.Value(Number)
			Return If(Values.Length = 0, tText, String.Format(tText, Values))
		End Function

		''' <summary>
		''' Records ex as the last error and logs it.
		''' </summary>
		Public Sub MELRADEX_AssertErrAttach(ex As Exception)
			cMELRADEX.MELRADEX_ErrAttach(0, ex.Source, False, -1, False, 0, 0, ex, "")
		End Sub

		''' <summary>
		''' Reads the embedded message table: one message a line, its number, a tab and its text.
		''' </summary>
		Private Function LoadMessages() As Dictionary(Of Integer, String)
			Dim tMessages As New Dictionary(Of Integer, String)
			Using tReader As New StreamReader(GetType(MELRADEXBase).Assembly.GetManifestResourceStream("MELRADEXMessages.txt"))
				Do While tReader.Peek() >= 0
					Dim tParts() As String = tReader.ReadLine().Split(vbTab.ToCharArray(), 2)
					tMessages(CInt(tParts(0))) = tParts(1)
				Loop
			End Using
			Return tMessages
		End Function
	End Module

	''' <summary>
	''' An error that the program tells the user in words of its own, or that carries another one.
	''' </summary>
	Public Class MELRADEXException
		Inherits Exception

		Public Sub New(Base As MELRADEXBase, Message As String)
			MyBase.New(Message)
			Base.cMELRADEXLog.InsertMsg("Exception: " & Message, True)
		End Sub

		Public Sub New(Base As MELRADEXBase, InnerException As Exception)
			MyBase.New(InnerException.Message, InnerException)
			Base.cMELRADEXLog.InsertMsg("Exception: " & InnerException.ToString(), True)
		End Sub

		''' <summary>
		''' The message of ex and, one a line, those of its inner exceptions that add to it.
		''' </summary>
		Public Shared Function MELRADEX_ExceptionMessage(ex As Exception) As String
			Dim tMessage As String = ex.Message
			Dim tInner As Exception = ex.InnerException
			Do While tInner IsNot Nothing
				If Not tMessage.Contains(tInner.Message) Then tMessage &= vbCrLf & tInner.Message
				tInner = tInner.InnerException
			Loop
			Return tMessage
		End Function
	End Class

End Namespace
