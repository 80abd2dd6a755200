' Wraps a QR code library in a COM-visible class that builds QR images from text, reads text back
' from image files and saves images as JPEG. GerarQRCode turns the class's enums into encoder
' settings and stores the result in QRCodeImagem. LerImagemQRCode loads a file into QRCodeImagem
' and decodes it into QRCodeTexto. SalvarQRCode writes QRCodeImagem to a chosen path. Every
' assignment of a non-null image to QRCodeImagem also writes a JPEG copy to this instance's temp
' file through QRCodeSalva. One of the first two methods must run before SalvarQRCode, which
' refuses to save when no image is held.
Imports System.Text
Imports System.IO

Imports System.Drawing.Imaging
Imports System.Drawing

Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data

''' <summary>
''' The ComClass attribute takes the three GUID constants below and exposes the public members to
''' COM clients.
''' </summary>
<ComClass(Sydavia.ClassId, Sydavia.InterfaceId, Sydavia.EventsId)> _
Public Class Sydavia

#Region " Declarações Globais "

    ''' <summary>
    ''' These identifiers are fixed for COM registration, so changing any of them makes COM clients
    ''' see a different class.
    ''' </summary>
    Public Const ClassId As String = "82548985-10a3-48dc-8767-5de406ba7c7e"
    Public Const InterfaceId As String = "4e53de3f-cdae-49a9-ba39-3ca994384ec2"
    Public Const EventsId As String = "fe57a522-ba1e-46c2-b71e-379b017cf5ab"

    ' Coloque aqui declarações de métodos e funções que desejar exportar como
    ' métodos da classe da automação.
#Region "Variáveis Locais"

  Private strTexto As String
  Private intTamanho As Integer
  Private intEncoding As Integer
  Private intVersao As Integer
  Private intCorrecaoNivel As Integer
  Private objImagem As Image
  Private objOLEImagem As Object
  ''' <summary>
  ''' A new GUID per instance gives each object its own temp file, so two instances never write to
  ''' the same copy.
  ''' </summary>
  Private strArquivoAX As String = Path.Combine(Path.GetTempPath(), "AX" & Guid.NewGuid().ToString())

#End Region

#Region "Propriedades da Classe usadas para definir QRCode"

  Public Property QRCodeTexto() As String
   Get
    Return strTexto
   End Get

   Set(ByVal Value As String)
      strTexto = Value
   End Set
  End Property


  ''' <summary>
  ''' QRCodeTamanho, QRCodeVersao, QRCodeEncoding and QRCodeCorrecao only store values; GerarQRCode
  ''' takes its settings from its own arguments and does not read them.
  ''' </summary>
  Public Property QRCodeTamanho() As Integer
   Get
      Return intTamanho
   End Get

   Set(ByVal Value As Integer)
      intTamanho = Value
   End Set
  End Property


  Public Property QRCodeVersao() As Integer
   Get
      Return intVersao
   End Get

   Set(ByVal Value As Integer)
      intVersao = Value
   End Set
  End Property


  ''' <summary>
  ''' The enum is stored in an Integer field and converted back on read, so TipoEncoding's numbering is
  ''' what persists.
  ''' </summary>
  Public Property QRCodeEncoding() As TipoEncoding
   Get
      Return intEncoding 'retorna o tipo  (convertido)
   End Get

   Set(ByVal Value As TipoEncoding)
      intEncoding = Value    'Define a propriedade (convertido)
   End Set
  End Property


  ''' <summary>
  ''' Stored as an Integer like QRCodeEncoding, so Correcao_L is 0 and Correcao_H is 3.
  ''' </summary>
  Public Property QRCodeCorrecao() As TipoCorrecao
   Get
      Return intCorrecaoNivel                  ' Usado para retornar o valor da propriedade esta 'propriedade' (convertido)
   End Get

   Set(ByVal Value As TipoCorrecao)
      intCorrecaoNivel = Value   'Define a propriedade (convertido)  
   End Set
  End Property


  Public Property QRCodeImagem() As System.Drawing.Image
   Get
      QRCodeImagem = objImagem
   End Get

   Set(ByVal Value As System.Drawing.Image)
      ' The setter has a side effect: after storing the image it calls QRCodeSalva, so a failed
      ' temp write surfaces as an exception from this assignment.
      objImagem = Value
      QRCodeSalva()
   End Set
  End Property

#End Region

#End Region

#Region "Rotinas da classe"

#Region "Métodos da classe"

    ''' <summary>
    ''' Default numbering gives Encode_AlphaNumeric 0, Encode_Numeric 1 and Encode_Byte 2.
    ''' </summary>
    Public Enum TipoEncoding
      Encode_AlphaNumeric
      Encode_Numeric
      Encode_Byte
  End Enum

    Public Enum TipoCorrecao
      Correcao_L
      Correcao_M
      Correcao_Q
      Correcao_H
  End Enum

#End Region

#Region "Método Construtor da classe"

  Public Sub New()
      MyBase.New()

   'Define os valores Default para QR Code apenas

      With Me
         .QRCodeTexto = String.Empty
         .QRCodeEncoding = Sydavia.TipoEncoding.Encode_Byte
         .QRCodeTamanho = 4
         .QRCodeVersao = 4
         .QRCodeCorrecao = Sydavia.TipoCorrecao.Correcao_M
         ' Assigning Nothing passes through QRCodeSalva, which returns at once, so construction
         ' creates no temp file.
         .QRCodeImagem = Nothing
      End With

  End Sub

#End Region

#Region "Métodos públicos da classe (exportados)"

  Public Sub SalvarQRCode(ByVal strNomeCompletoArquivoJPG As String, Optional ByVal bolSobreEscrever As Boolean = False)

   Dim osw As FileStream

      ' The existing-file check runs before the image check, so a refused overwrite is reported
      ' even when there is no image.
      If File.Exists(strNomeCompletoArquivoJPG) Then
         If Not bolSobreEscrever Then
            Throw New Exception("Arquivo já existe, e não deve ser sobreescrito")
         End If
      End If

      If Me.QRCodeImagem Is Nothing Then
         Throw New Exception("Nenhum imagem para salvar. Chame GerarQRCode para gerar uma imagem a salvar")
      End If

      Try
         ' FileMode.Create truncates an existing file, which is what overwriting means here.
         osw = New FileStream(strNomeCompletoArquivoJPG, FileMode.Create)
         '   grava o arquivo 
         Me.QRCodeImagem.Save(osw, ImageFormat.Jpeg)

      Catch ex As Exception
         ' The original error stays in InnerException; the message only names the method.
         Throw New Exception("Método SalvarQRCode", ex)

      Finally
         If osw IsNot Nothing Then
            osw.Close()
            osw.Dispose()
         End If

      End Try

  End Sub

  ''' <summary>
  ''' Only QRCodeImagem is updated here; QRCodeTexto and the other setting properties keep their old
  ''' values.
  ''' </summary>
  Public Sub GerarQRCode(ByVal strQRCodeTexto As String, _
                         Optional ByVal intQRCodeEncoding As TipoEncoding = Sydavia.TipoEncoding.Encode_Byte, _
                         Optional ByVal intQRCodeTamanho As Integer = 4, _
                         Optional ByVal intQRCodeVersao As Integer = 4, _
                         Optional ByVal intQRCodeCorrecao As TipoCorrecao = Sydavia.TipoCorrecao.Correcao_M)

   ' Gera o QR Code (bitMap) e define na Propriedade QRCodeImagem

      Dim objEncoder As New QRCodeEncoder
      ' Text made only of spaces counts as empty. The image is cleared first, so a later
      ' SalvarQRCode cannot save an image from an earlier call.
      If strQRCodeTexto.Trim = String.Empty Then
         Me.QRCodeImagem = Nothing
         Throw New Exception("Texto do QRCode não informado")
      End If

      ' A value outside TipoEncoding matches no branch and leaves the encoder's mode unchanged.
      If intQRCodeEncoding = Sydavia.TipoEncoding.Encode_Byte Then
         objEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE
      ElseIf intQRCodeEncoding = Sydavia.TipoEncoding.Encode_AlphaNumeric Then
         objEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.ALPHA_NUMERIC
      ElseIf intQRCodeEncoding = Sydavia.TipoEncoding.Encode_Numeric Then
         objEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.NUMERIC
      End If

      ' With version 4 the symbol has 17 + 4×4 = 33 modules per side, so scale 4 draws it about
      ' 132 pixels wide.
      objEncoder.QRCodeScale = intQRCodeTamanho
      objEncoder.QRCodeVersion = intQRCodeVersao

      If intQRCodeCorrecao = Sydavia.TipoCorrecao.Correcao_H Then
         objEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.H
      ElseIf intQRCodeCorrecao = Sydavia.TipoCorrecao.Correcao_L Then
         objEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.L
      ElseIf intQRCodeCorrecao = Sydavia.TipoCorrecao.Correcao_M Then
         objEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.M
      ElseIf intQRCodeCorrecao = Sydavia.TipoCorrecao.Correcao_Q Then
         objEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.Q
      End If

      Try
         ' This assignment goes through the property, so the new image is also written to the temp
         ' file.
         Me.QRCodeImagem = objEncoder.Encode(strQRCodeTexto)
      Catch ex As Exception
         Throw New Exception("Método GerarQRCode", ex)
      Finally
         objEncoder = Nothing
      End Try

  End Sub

   Public Sub LerImagemQRCode(ByVal strNomeCompletoArquivoJPG As String)

      Dim decoder As New QRCodeDecoder()

      If File.Exists(strNomeCompletoArquivoJPG) = False Then
         Throw New Exception("Arquivo .JPG informado não existe")
      End If

      Dim bitmapImage As QRCodeBitmapImage

      Try
         'lê imagem do arquivo nomeado
         Using objArquivo As New Bitmap(strNomeCompletoArquivoJPG)
            ' The pixels are copied into a new Bitmap before the Using block disposes the one read
            ' from the file, which releases the file while keeping a usable image.
            Me.QRCodeImagem = New Bitmap(objArquivo)
         End Using
         ' Decoding uses the copy now held in QRCodeImagem, not the disposed file bitmap.
         bitmapImage = New QRCodeBitmapImage(Me.QRCodeImagem)
         'decodifica a imagem
         Me.QRCodeTexto = decoder.decode(bitmapImage)

      Catch ex As Exception
         Throw New Exception("Método LerImagemQRCode", ex)
      Finally
         decoder = Nothing
         bitmapImage = Nothing
      End Try

   End Sub

#End Region

  ' Coloque aqui declarações de métodos e funções que desejar exportar como
  ' métodos da classe da automação (internos, não serão acessíveis como publico)    
#End Region

#Region "Rotinas internas da classe, para uso interno apenas (não serão acessíveis como publicos)"

#Region "Métodos de testes - Pode apagar depois"

   ''' <summary>
   ''' Echoes its argument inside a fixed label; for example, "abc" returns "Texto Recebido :
   ''' (abc)".
   ''' </summary>
   Public Function TestaTexto(ByVal strTexto As String) As String
      Return "Texto Recebido : (" & strTexto & ")"
   End Function

#End Region

#Region "Métodos utilitários"

   ''' <summary>
   ''' Rewrites strArquivoAX each time it is called, replacing the previous copy; with no image it
   ''' does nothing.
   ''' </summary>
   Private Sub QRCodeSalva()

      Dim osw As FileStream


      If QRCodeImagem Is Nothing Then
         Exit Sub
      End If

      Try
         osw = New FileStream(strArquivoAX, FileMode.Create)
         '   grava o arquivo 
         Me.QRCodeImagem.Save(osw, ImageFormat.Jpeg)
      Catch ex As Exception
         Throw New Exception("Método QRCodeSalva", ex)
      Finally
         If osw IsNot Nothing Then
            osw.Close()
            osw.Dispose()
         End If
      End Try

   End Sub

#End Region

#End Region

End Class
