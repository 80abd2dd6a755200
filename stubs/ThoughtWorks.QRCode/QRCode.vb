' Stand-in for the QR codec that Sydavia.vb imports, with only the members it calls. The QR work
' itself (symbol, error correction, reading) is handed on to ZXing.Net.

Namespace ThoughtWorks.QRCode.Codec

   Public Class QRCodeEncoder

      Public Enum ENCODE_MODE
         ALPHA_NUMERIC
         NUMERIC
         [BYTE]
      End Enum

      Public Enum ERROR_CORRECTION
         L
         M
         Q
         H
      End Enum

      ' The QR alphanumeric set; its first ten characters are the numeric set.
      Private Const AlphaNumericSet As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:"
      Private Shared ReadOnly Levels As ErrorCorrectionLevel() = {ErrorCorrectionLevel.L, ErrorCorrectionLevel.M, ErrorCorrectionLevel.Q, ErrorCorrectionLevel.H}

      Public Property QRCodeEncodeMode As ENCODE_MODE = ENCODE_MODE.BYTE
      Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M
      Public Property QRCodeScale As Integer = 4
      Public Property QRCodeVersion As Integer = 4

      ' Throws when the text has characters outside the mode or does not fit the version.
      Public Function Encode(ByVal content As String) As Bitmap
         Dim allowed As String = Nothing
         If QRCodeEncodeMode = ENCODE_MODE.NUMERIC Then allowed = AlphaNumericSet.Substring(0, 10)
         If QRCodeEncodeMode = ENCODE_MODE.ALPHA_NUMERIC Then allowed = AlphaNumericSet
         If allowed IsNot Nothing AndAlso content.Any(Function(c) allowed.IndexOf(c) < 0) Then
            Throw New ArgumentException("Text has characters outside the " & QRCodeEncodeMode.ToString() & " mode")
         End If

         ' 17 + 4 * version modules a side, plus a quiet zone of 4 modules on each side.
         Dim side As Integer = (25 + 4 * QRCodeVersion) * QRCodeScale
         Dim writer As New BarcodeWriter With {
            .Format = BarcodeFormat.QR_CODE,
            .Options = New QrCodeEncodingOptions With {
               .QrVersion = QRCodeVersion,
               .ErrorCorrection = Levels(QRCodeErrorCorrect),
               .CharacterSet = "UTF-8",
               .Margin = 4,
               .Width = side,
               .Height = side}}
         Return writer.Write(content)
      End Function

   End Class

   Public Class QRCodeDecoder

      ' Throws when the image holds no QR code.
      Public Function decode(ByVal image As QRCodeBitmapImage) As String
         Dim reader As New BarcodeReader()
         reader.Options.PossibleFormats = {BarcodeFormat.QR_CODE}
         reader.Options.TryHarder = True
         Dim result As Result = reader.Decode(image.Image)
         If result Is Nothing Then Throw New ArgumentException("No QR code found in the image")
         Return result.Text
      End Function

   End Class

End Namespace

Namespace ThoughtWorks.QRCode.Codec.Data

   Public Class QRCodeBitmapImage

      Friend ReadOnly Image As Bitmap

      Public Sub New(ByVal image As Bitmap)
         Me.Image = image
      End Sub

   End Class

End Namespace
