Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Public Class clsEncrypt
 ''' <summary>
 ''' A single TripleDES provider is shared by every method. Its Key and IV are set once in the
 ''' constructor, so all output from one instance uses the same key and IV.
 ''' </summary>
 Private TripleDESalg As New TripleDESCryptoServiceProvider()
 Public Event ErrorOccurred(ByVal Msg As String)
 ''' <summary>
 ''' When True, each caught error is also shown in a message box, after it has been logged and
 ''' ErrorOccurred has been raised.
 ''' </summary>
 Private m_EnabledErrorMsgBox As Boolean = False
 Private u8 As Encoding = Encoding.UTF8
 ''' <summary>
 ''' Folder prefix for the daily log file, set by ReadConfigFile. When empty, the log name is
 ''' relative to the current directory.
 ''' </summary>
 Private ErrorLogPath As String = ""

 Public Property EnabledErrorMsgBox() As Boolean
  Get
   EnabledErrorMsgBox = m_EnabledErrorMsgBox
  End Get
  Set(ByVal value As Boolean)
   m_EnabledErrorMsgBox = value
  End Set
 End Property


 '---!Text-to-Text
 Public Function EncryptTextToText(ByVal text As String) As String 'OK
  Try
   ' Text goes through PackedStr and is then UTF-8 encoded. Padding fills the 8-byte block, so 5
   ' input bytes give 8 cipher bytes and 12 Base64 characters.
   Dim bytes() As Byte = u8.GetBytes(PackedStr(text))
   ' A fresh encryptor is made on each call, so every string starts from the same IV.
   Return Convert.ToBase64String(Transform(bytes, TripleDESalg.CreateEncryptor))
  Catch ex As Exception
   SendToErrorLogFile("Error in Encrypting String To String: Time = " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "--- Error Message=" & ex.Message)
   RaiseEvent ErrorOccurred(ex.Message)
   If m_EnabledErrorMsgBox Then MsgBox(ex.Message)
   Return ""
  End Try
 End Function

 '---!Text-to-File
 Public Sub EncryptTextToFile(ByVal text As String, ByVal FileName As String) 'OK
  Dim fs As FileStream = Nothing
  Dim w As StreamWriter = Nothing
  Try
   fs = New FileStream(FileName, FileMode.Create)
   w = New StreamWriter(fs)
   ' EncryptTextToText reports its own errors and returns "", so a failed encryption still writes
   ' an empty line here.
   w.WriteLine(EncryptTextToText(text))
   w.Close()
   fs.Close()
  Catch ex As Exception
   SendToErrorLogFile("Error in Encrypting String To File: Time = " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "--- Error Message=" & ex.Message)
   RaiseEvent ErrorOccurred(ex.Message)
   If m_EnabledErrorMsgBox Then MsgBox(ex.Message)
   ' Either object may still be Nothing if the constructor that would create it threw. The writer
   ' is closed before the stream it wraps.
   If Not w Is Nothing Then w.Close()
   If Not fs Is Nothing Then fs.Close()
  End Try
 End Sub

 '---!File-to-Text
 Public Function EncryptFileToText(ByVal SourceFile As String) As String 'OK
  Dim fs As FileStream = Nothing
  Dim r As StreamReader = Nothing
  Try
   fs = New FileStream(SourceFile, FileMode.Open, FileAccess.Read)
   r = New StreamReader(fs)
   ' The whole file is read in one call and encrypted as one Base64 string.
   Dim s As String = EncryptTextToText(r.ReadToEnd)
   r.Close()
   fs.Close()
   Return s
  Catch ex As Exception
   SendToErrorLogFile("Error in Encrypting File Context To String: Time = " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "--- Error Message=" & ex.Message)
   RaiseEvent ErrorOccurred(ex.Message)
   If m_EnabledErrorMsgBox Then MsgBox(ex.Message)
   If Not r Is Nothing Then r.Close()
   If Not fs Is Nothing Then fs.Close()
   Return ""
  End Try
 End Function

 '---!File-to-File
 Public Sub EncryptFileToFile(ByVal SourceFile As String, ByVal DestinationFile As String) 'OK
  Dim fs1 As FileStream = Nothing
  Dim fs2 As FileStream = Nothing
  Dim r As StreamReader = Nothing
  Dim w As StreamWriter = Nothing
  Try
   fs1 = New FileStream(SourceFile, FileMode.Open, FileAccess.Read)
   r = New StreamReader(fs1)
   ' The destination is truncated by FileMode.Create only after the source opened, so a missing
   ' source leaves the destination untouched.
   fs2 = New FileStream(DestinationFile, FileMode.Create)
   w = New StreamWriter(fs2)
   w.WriteLine(EncryptTextToText(r.ReadToEnd))
   r.Close()
   fs1.Close()
   w.Close()
   fs2.Close()

  Catch ex As Exception
   SendToErrorLogFile("Error in Encrypting File Context To File: Time = " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "--- Error Message=" & ex.Message)
   RaiseEvent ErrorOccurred(ex.Message)
   If m_EnabledErrorMsgBox Then MsgBox(ex.Message)
   ' Objects are closed in reverse order of opening, and each one only if it was created.
   If Not w Is Nothing Then w.Close()
   If Not fs2 Is Nothing Then fs2.Close()
   If Not r Is Nothing Then r.Close()
   If Not fs1 Is Nothing Then fs1.Close()
  End Try
 End Sub


 '---!Set and Get
 Public ReadOnly Property Version() As String
  Get
   Return "1.0.0"
  End Get
 End Property


 '---!Functions and Procedures
 Private Function Transform(ByVal input() As Byte, ByVal CryptoTransform As ICryptoTransform) As Byte()
  Dim memStream As New MemoryStream

  Dim CryptStream As New CryptoStream(memStream, CryptoTransform, CryptoStreamMode.Write)
  CryptStream.Write(input, 0, input.Length)
  ' FlushFinalBlock writes the padded last block. Without it, that block would be missing from
  ' memStream.
  CryptStream.FlushFinalBlock()

  memStream.Position = 0
  ' The upper bound is Length - 1, so the array holds exactly Length bytes. For example, 16
  ' buffered bytes give result(15).
  Dim result(CInt(memStream.Length - 1)) As Byte
  memStream.Read(result, 0, result.Length)

  memStream.Close()
  CryptStream.Close()

  Return result
 End Function

 'Constructure
 Sub New()
  ' The key must be 16 or 24 bytes and the IV 8 bytes, or these setters throw.
  TripleDESalg.Key = u8.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
  TripleDESalg.IV = u8.GetBytes("12345678")
  ' The config is read once here, so the log folder stays fixed for the object's life.
  ReadConfigFile()
 End Sub
 Private Sub ReadConfigFile()
  Dim FS As FileStream = Nothing
  Dim Inf As StreamReader = Nothing
  Try
   FS = New FileStream("Lorvatro_Dll_Config.cnf", FileMode.OpenOrCreate, FileAccess.Read)
   Inf = New StreamReader(FS)
   ' Only the first line is used, as the log folder.
   If Not Inf.EndOfStream Then ErrorLogPath = Inf.ReadLine
   If ErrorLogPath.Length > 0 Then
    ' For example, "C:\Logs" becomes "C:\Logs\", while a path already ending in a backslash is
    ' left unchanged.
    If Not ErrorLogPath(ErrorLogPath.Length - 1) = "\" Then ErrorLogPath += "\"
   End If
   Inf.Close()
   FS.Close()
  Catch ex As Exception
   ' This runs from New, so no event handler can be attached yet and m_EnabledErrorMsgBox is still
   ' False. Only the log entry has an effect.
   SendToErrorLogFile("Error in Reading ConfigFile: Time = " & Now.Hour & ":" & Now.Minute & ":" & Now.Second & "---" & ex.Message)
   RaiseEvent ErrorOccurred("Error in Reading ConfigFile:" & vbCr & ex.Message)
   If m_EnabledErrorMsgBox Then MsgBox("Error in Reading ConfigFile:" & vbCr & ex.Message)
   If Not Inf Is Nothing Then Inf.Close()
   If Not FS Is Nothing Then FS.Close()
  End Try
 End Sub
 Private Sub SendToErrorLogFile(ByVal msg As String)
  Dim fs As FileStream
  Dim LFileName As String = GetCurrentErrorLogFile()
  Try
   If My.Computer.FileSystem.FileExists(LFileName) Then
    fs = New FileStream(LFileName, FileMode.Append, FileAccess.Write)
   Else
    fs = New FileStream(LFileName, FileMode.Create, FileAccess.Write)
   End If
   Dim s As New StreamWriter(fs)
   s.WriteLine(msg)
   s.Close()
   fs.Close()
  Catch ex As Exception
   'A log that can't be written must not stop the caller's cleanup and report
  End Try
 End Sub
 Private Function GetCurrentErrorLogFile() As String
  Dim Dt As Date = Now
  ' Single-digit parts get a leading zero through IIf, so month 3 and day 7 give "-03-07", while
  ' month 11 stays "-11".
  Return ErrorLogPath & "Lorvatro_Dll_Log-" & Dt.Year & IIf(Dt.Month < 10, "-0", "-") & Dt.Month & IIf(Dt.Day < 10, "-0", "-") & Dt.Day & ".log"
 End Function
 Private Function StrToByte(ByVal Str As String) As Byte()
  ' The Short index overflows for strings longer than 32767 characters.
  Dim i As Short
  Dim b(Str.Length - 1) As Byte
  For i = 0 To Str.Length - 1
   b(i) = Asc(Str.Chars(i))
  Next i
  Return b
 End Function
 Private Function ByteToStr(ByVal ByteStr As Byte()) As String
  Dim i As Short, s As String = ""
  For i = 0 To ByteStr.Length - 1
   ' Each byte becomes one character through Chr, and the string is rebuilt by repeated
   ' concatenation.
   s = s & (Chr(ByteStr(i)))
  Next i
  Return s
 End Function
 Private Function PackedStr(ByVal Str As String) As String
  ' The input is returned unchanged, so encryption covers the text exactly as given.
  Return Str
 End Function

End Class
