Imports System.IO
Imports TripleDES_EncLib
Imports Xunit

' One class, so the tests that share the working directory's config and log files run one after another.
Public Class clsEncryptTests
 ''' <summary>
 ''' Expected Base64 output for "hello world", shared by the text and file tests so all four
 ''' encryption paths must agree.
 ''' </summary>
 Private Const HelloCipher As String = "szUKBD/x/ECeYJZxTgxqeg=="

 <Fact>
 Public Sub EncryptTextToText()
  Dim enc As New clsEncrypt()
  Assert.Equal(HelloCipher, enc.EncryptTextToText("hello world"))
  Assert.Equal("BKhBkf5w/pU=", enc.EncryptTextToText("abc"))
 End Sub

 <Fact>
 Public Sub EncryptTextToFile()
  Dim dest As String = Path.GetTempFileName()
  Try
   Dim enc As New clsEncrypt()
   enc.EncryptTextToFile("hello world", dest)
   ' ReadAllLines yields exactly one element, so the destination holds only the ciphertext as a
   ' single line.
   Assert.Equal(New String() {HelloCipher}, File.ReadAllLines(dest))
  Finally
   File.Delete(dest)
  End Try
 End Sub

 <Fact>
 Public Sub EncryptFileToText()
  Dim source As String = Path.GetTempFileName()
  Try
   Dim contents As String = "first line" & vbLf & "second line" & vbLf
   File.WriteAllText(source, contents)
   Dim enc As New clsEncrypt()
   ' The whole file, line feeds included, must encrypt the same as the same string passed
   ' directly.
   Assert.Equal(enc.EncryptTextToText(contents), enc.EncryptFileToText(source))
  Finally
   File.Delete(source)
  End Try
 End Sub

 <Fact>
 Public Sub EncryptFileToFile()
  Dim source As String = Path.GetTempFileName()
  Dim dest As String = Path.GetTempFileName()
  Try
   File.WriteAllText(source, "hello world")
   Dim enc As New clsEncrypt()
   enc.EncryptFileToFile(source, dest)
   Assert.Equal(New String() {HelloCipher}, File.ReadAllLines(dest))
  Finally
   File.Delete(source)
   File.Delete(dest)
  End Try
 End Sub

 <Fact>
 Public Sub ErrorsAreRaisedAndLogged()
  Dim logDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
  Directory.CreateDirectory(logDir)
  ' The expected log name carries today's date in yyyy-MM-dd form.
  Dim logFile As String = Path.Combine(logDir, "Lorvatro_Dll_Log-" & Now.ToString("yyyy-MM-dd") & ".log")
  ' Writes the fresh temp directory's path into the working directory's config file; it is deleted
  ' in Finally so the other tests don't see it.
  File.WriteAllText("Lorvatro_Dll_Config.cnf", logDir & vbLf)
  Try
   Dim enc As New clsEncrypt()
   Dim messages As New List(Of String)
   AddHandler enc.ErrorOccurred, Sub(msg) messages.Add(msg)

   ' A Nothing input returns an empty string and raises exactly one ErrorOccurred event instead of
   ' throwing.
   Assert.Equal("", enc.EncryptTextToText(Nothing))
   Assert.Single(messages)
   ' A missing source file behaves the same way, raising a second event.
   Assert.Equal("", enc.EncryptFileToText(Path.Combine(logDir, "missing.txt")))
   Assert.Equal(2, messages.Count)
   ' Both errors stand in today's log: the second is appended to the first.
   Dim log As String = File.ReadAllText(logFile)
   Assert.Contains(messages(0), log)
   Assert.Contains(messages(1), log)
  Finally
   File.Delete("Lorvatro_Dll_Config.cnf")
   Directory.Delete(logDir, True)
  End Try
 End Sub
End Class
