' What a COM client does: creates the class by its ProgId and calls it late-bound. There is no
' COM here; CreateObject finds the class by its full name instead.
' Usage: SydaviaExample.exe "text" file.jpg
Module Program

   Sub Main(ByVal args As String())
      Try
         Dim qr As Object = CreateObject("Sydavia.QRCodeClass.Sydavia")
         qr.GerarQRCode(args(0))
         qr.SalvarQRCode(args(1), True)
         qr.LerImagemQRCode(args(1))
         Console.WriteLine(qr.QRCodeTexto)
      Catch ex As Exception
         Console.WriteLine(ex.Message)
         If ex.InnerException IsNot Nothing Then Console.WriteLine(ex.InnerException.Message)
      End Try
   End Sub

End Module
