' Each test runs in a temp folder of its own, which is also its working folder.
Public Class SydaviaTests
   Implements IDisposable

   ''' <summary>
   ''' Each test instance gets a new GUID-named folder under the temp path, so tests running side by
   ''' side never share or overwrite files.
   ''' </summary>
   Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

   Public Sub New()
      Directory.CreateDirectory(folder)
      ' Making the folder the working directory keeps any relative path the code under test writes
      ' inside this test's own folder.
      Environment.CurrentDirectory = folder
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      ' Moving the working directory out first means the folder is no longer the process's current
      ' directory when it is deleted with everything in it.
      Environment.CurrentDirectory = Path.GetTempPath()
      Directory.Delete(folder, True)
   End Sub

   Private Function ReadBack(ByVal file As String) As String
      ' A fresh instance guarantees the returned text comes only from decoding the file, never
      ' from a generator's state.
      Dim reader As New Sydavia()
      reader.LerImagemQRCode(file)
      Return reader.QRCodeTexto
   End Function

   <Theory>
   <InlineData("Olá, Sydavia: ação é já!", Sydavia.TipoEncoding.Encode_Byte, Sydavia.TipoCorrecao.Correcao_M)>
   <InlineData("SYDAVIA 2026 $%*+-./:", Sydavia.TipoEncoding.Encode_AlphaNumeric, Sydavia.TipoCorrecao.Correcao_L)>
   <InlineData("0123456789", Sydavia.TipoEncoding.Encode_Numeric, Sydavia.TipoCorrecao.Correcao_Q)>
   <InlineData("texto 1", Sydavia.TipoEncoding.Encode_Byte, Sydavia.TipoCorrecao.Correcao_H)>
   <InlineData("This text has far too many bytes for a QR code of version four at level M.", Sydavia.TipoEncoding.Encode_Byte, Sydavia.TipoCorrecao.Correcao_M, 3, 10)>
   Public Sub GeneratedCodeSavedAsJpegReadsBackTheSameText(ByVal text As String, ByVal encoding As Sydavia.TipoEncoding, ByVal correction As Sydavia.TipoCorrecao, Optional ByVal size As Integer = 4, Optional ByVal version As Integer = 4)
      Dim file As String = Path.Combine(folder, "qr.jpg")
      Dim qr As New Sydavia()
      ' The last case passes version 10 and size 3 because the same text overflows version 4 at
      ' level M, as the failure test shows.
      qr.GerarQRCode(text, encoding, size, version, correction)
      ' 17 + 4 * version modules a side and a quiet zone of 4 on each side, size pixels a module.
      Assert.Equal((25 + 4 * version) * size, qr.QRCodeImagem.Width)
      qr.SalvarQRCode(file)
      ' JPEG is lossy, so this checks that the exact text, accents included, still decodes.
      Assert.Equal(text, ReadBack(file))
   End Sub

   <Fact>
   Public Sub BlankTextThrowsAndClearsTheEarlierImage()
      Dim qr As New Sydavia()
      qr.GerarQRCode("antes")
      Dim ex = Assert.Throws(Of Exception)(Sub() qr.GerarQRCode("   "))
      Assert.Equal("Texto do QRCode não informado", ex.Message)
      ' A failed call must leave no image behind, not the one from "antes".
      Assert.Null(qr.QRCodeImagem)
   End Sub

   <Theory>
   <InlineData("12A4", Sydavia.TipoEncoding.Encode_Numeric)>
   <InlineData("This text has far too many bytes for a QR code of version four at level M.", Sydavia.TipoEncoding.Encode_Byte)>
   Public Sub EncoderFailureIsWrappedWithTheMethodName(ByVal text As String, ByVal encoding As Sydavia.TipoEncoding)
      ' The encoder's error, here "A" outside numeric mode or too much text for the default
      ' version, is kept as InnerException.
      Dim ex = Assert.Throws(Of Exception)(Sub() Call New Sydavia().GerarQRCode(text, encoding))
      Assert.Equal("Método GerarQRCode", ex.Message)
      Assert.NotNull(ex.InnerException)
   End Sub

   <Fact>
   Public Sub SaveRefusesAnExistingFileUnlessToldToOverwrite()
      Dim file As String = Path.Combine(folder, "qr.jpg")
      System.IO.File.WriteAllText(file, "old")
      Dim qr As New Sydavia()
      ' No image exists yet, so the existing-file check must come before the missing-image check.
      Dim ex = Assert.Throws(Of Exception)(Sub() qr.SalvarQRCode(file))
      Assert.Equal("Arquivo já existe, e não deve ser sobreescrito", ex.Message)

      qr.GerarQRCode("novo")
      qr.SalvarQRCode(file, True)
      Assert.Equal("novo", ReadBack(file))
   End Sub

   <Fact>
   Public Sub SaveWithoutImageThrows()
      Dim ex = Assert.Throws(Of Exception)(Sub() Call New Sydavia().SalvarQRCode(Path.Combine(folder, "qr.jpg")))
      Assert.StartsWith("Nenhum imagem para salvar.", ex.Message)
   End Sub

   <Fact>
   Public Sub ReadFailsOnMissingFileAndOnImageWithoutCode()
      Dim file As String = Path.Combine(folder, "blank.jpg")
      Dim ex = Assert.Throws(Of Exception)(Sub() ReadBack(file))
      ' A missing file is reported before any decoding is tried.
      Assert.Equal("Arquivo .JPG informado não existe", ex.Message)

      Using blank As New Bitmap(100, 100)
         blank.Save(file, Imaging.ImageFormat.Jpeg)
      End Using
      ex = Assert.Throws(Of Exception)(Sub() ReadBack(file))
      Assert.Equal("Método LerImagemQRCode", ex.Message)
   End Sub

   <Fact>
   Public Sub GenerationWorksInAWorkingFolderThatCannotBeWritten()
      ' "/proc" cannot be written on Linux, so generation must not need to write to the working
      ' folder.
      Environment.CurrentDirectory = "/proc"
      Dim qr As New Sydavia()
      qr.GerarQRCode("pasta só de leitura")
      Assert.NotNull(qr.QRCodeImagem)
   End Sub

   <Fact>
   Public Sub TestaTextoEchoesItsInput()
      Assert.Equal("Texto Recebido : (x)", New Sydavia().TestaTexto("x"))
   End Sub

End Class
