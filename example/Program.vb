Imports TripleDES_EncLib

' Prints the library's version, then the Triple DES ciphertext (Base64) of each argument.
Module Program
 Private WithEvents Enc As clsEncrypt

 Private Sub Enc_ErrorOccurred(ByVal Msg As String) Handles Enc.ErrorOccurred
  Console.Error.WriteLine(Msg)
 End Sub

 Sub Main(ByVal args As String())
  Enc = New clsEncrypt()
  Console.WriteLine("Version " & Enc.Version)
  For Each text As String In args
   Console.WriteLine(Enc.EncryptTextToText(text))
  Next
 End Sub
End Module
