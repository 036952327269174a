Imports System.Runtime.InteropServices

Namespace Global.WTErrorReporting.SendFileTo

	''' <summary>
	''' Mail through Simple MAPI (MAPI32.DLL): recipients and attachments are gathered, then
	''' SendMailPopup hands the message to the mail client's compose window.
	''' </summary>
	Public Class MAPI

		Private Const MAPI_TO As Integer = 1
		''' <summary>
		''' Used together in SendMailPopup: MAPI may show a logon prompt, and the message opens in
		''' the compose dialog instead of being sent directly.
		''' </summary>
		Private Const MAPI_LOGON_UI As Integer = &H1
		Private Const MAPI_DIALOG As Integer = &H8

		''' <summary>
		''' These lists are never cleared, so a second SendMailPopup call sends the same recipients
		''' and attachments again.
		''' </summary>
		Private ReadOnly mRecipients As New List(Of MapiRecipDesc)
		Private ReadOnly mAttachments As New List(Of MapiFileDesc)

		''' <summary>
		''' MapiMessage is a class, so passing it ByVal still marshals a pointer to its fields; Ansi
		''' makes every string single-byte.
		''' </summary>
		<DllImport("MAPI32.DLL", CharSet:=CharSet.Ansi)> _
		Private Shared Function MAPISendMail(ByVal vSession As IntPtr, ByVal vUIParam As IntPtr, ByVal vMessage As MapiMessage, ByVal vFlags As Integer, ByVal vReserved As Integer) As Integer
		End Function

		Public Sub AddRecipientTo(ByVal vEmail As String)
			' Address stays Nothing, so the e-mail text goes in as the recipient's name only.
			mRecipients.Add(New MapiRecipDesc With {.RecipClass = MAPI_TO, .Name = vEmail})
		End Sub

		Public Sub AddAttachment(ByVal vFilePath As String)
			' A Position of -1 keeps the attachment out of the body text. Name holds the file name
			' alone, so C:\x\Errors.Log gives Errors.Log.
			mAttachments.Add(New MapiFileDesc With {.Position = -1, .Path = vFilePath, .Name = IO.Path.GetFileName(vFilePath)})
		End Sub

		''' <summary>
		''' Opens the compose window with the message filled in. The result is MAPISendMail's:
		''' 0 on success, a MAPI error code otherwise.
		''' </summary>
		Public Function SendMailPopup(ByVal vSubject As String, ByVal vBody As String) As Integer
			Dim vMessage As New MapiMessage With {.Subject = vSubject, .NoteText = vBody}
			' ToArray fills the counts through ByRef, so each count always matches its block.
			vMessage.Recips = ToArray(mRecipients, vMessage.RecipCount)
			vMessage.Files = ToArray(mAttachments, vMessage.FileCount)
			Try
				Return MAPISendMail(IntPtr.Zero, IntPtr.Zero, vMessage, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
			Finally
				' The Finally block frees both blocks even when the call throws, for example when
				' MAPI32.DLL cannot be loaded.
				FreeArray(Of MapiRecipDesc)(vMessage.Recips, vMessage.RecipCount)
				FreeArray(Of MapiFileDesc)(vMessage.Files, vMessage.FileCount)
			End Try
		End Function

		''' <summary>
		''' Copies vItems into one block of unmanaged memory, as MAPI takes its arrays.
		''' </summary>
		Private Shared Function ToArray(Of T)(ByVal vItems As List(Of T), ByRef vCount As Integer) As IntPtr
			vCount = vItems.Count
			If vCount = 0 Then Return IntPtr.Zero
			' With two recipients of size s, the block takes 2*s bytes, and item i starts at
			' offset i*s.
			Dim vSize As Integer = Marshal.SizeOf(GetType(T))
			Dim vArray As IntPtr = Marshal.AllocHGlobal(vSize * vCount)
			For i As Integer = 0 To vCount - 1
				' False is passed because the new memory holds nothing to destroy yet. FreeArray
				' releases the strings copied in here.
				Marshal.StructureToPtr(vItems(i), vArray + i * vSize, False)
			Next
			Return vArray
		End Function

		Private Shared Sub FreeArray(Of T)(ByVal vArray As IntPtr, ByVal vCount As Integer)
			If vArray = IntPtr.Zero Then Return
			Dim vSize As Integer = Marshal.SizeOf(GetType(T))
			For i As Integer = 0 To vCount - 1
				Marshal.DestroyStructure(vArray + i * vSize, GetType(T))
			Next
			Marshal.FreeHGlobal(vArray)
		End Sub

		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
		Private Class MapiMessage
			Public Reserved As Integer
			Public Subject As String
			Public NoteText As String
			Public MessageType As String
			Public DateReceived As String
			Public ConversationID As String
			Public Flags As Integer
			Public Originator As IntPtr
			Public RecipCount As Integer
			Public Recips As IntPtr
			Public FileCount As Integer
			Public Files As IntPtr
		End Class

		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
		Private Structure MapiRecipDesc
			Public Reserved As Integer
			Public RecipClass As Integer
			Public Name As String
			Public Address As String
			Public EIDSize As Integer
			Public EntryID As IntPtr
		End Structure

		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
		Private Structure MapiFileDesc
			Public Reserved As Integer
			Public Flags As Integer
			Public Position As Integer
			Public Path As String
			Public Name As String
			Public FileType As IntPtr
		End Structure

	End Class

End Namespace
