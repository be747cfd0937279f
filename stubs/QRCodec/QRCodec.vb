' Stand-in for the outside QR code library that globales.vb (FuncionCrearQR, FuncionLeerQR) calls.
' No package registry serves that library, so this small replacement keeps only the members the
' code calls and hands the real encoding and decoding on to ZXing.Net.
Imports System.Collections.Generic
Imports System.Drawing
Imports ZXing
Imports ZXing.QrCode.Internal

Namespace evvizo.QR.Codec

    Public Class QRCodeEncoder

        Public Enum ENCODE_MODE
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            L
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE
        Public Property QRCodeScale As Integer
        Public Property QRCodeVersion As Integer
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION

        ''' <summary>
        ''' Dibuja cada módulo del símbolo como un cuadro de QRCodeScale pixeles, con la zona
        ''' silenciosa de 4 módulos que pide el estándar alrededor.
        ''' </summary>
        Public Function Encode(content As String) As Bitmap
            Dim pistas As New Dictionary(Of EncodeHintType, Object)
            pistas(EncodeHintType.QR_VERSION) = QRCodeVersion

            ' Se usa el nivel de ZXing que lleva el mismo nombre que el nivel pedido.
            Dim nivel As ErrorCorrectionLevel = CType(GetType(ErrorCorrectionLevel).GetField(QRCodeErrorCorrect.ToString()).GetValue(Nothing), ErrorCorrectionLevel)
            Dim matriz As ByteMatrix = Encoder.encode(content, nivel, pistas).Matrix

            Dim margen As Integer = 4
            Dim imagen As New Bitmap((matriz.Width + 2 * margen) * QRCodeScale, (matriz.Height + 2 * margen) * QRCodeScale)
            Using g As Graphics = Graphics.FromImage(imagen)
                g.Clear(Color.White)
                For y As Integer = 0 To matriz.Height - 1
                    For x As Integer = 0 To matriz.Width - 1
                        If matriz(x, y) = 1 Then
                            g.FillRectangle(Brushes.Black, (x + margen) * QRCodeScale, (y + margen) * QRCodeScale, QRCodeScale, QRCodeScale)
                        End If
                    Next
                Next
            End Using
            Return imagen
        End Function
    End Class

    Public Class QRCodeDecoder
        Public Function decode(image As Data.QRCodeBitmapImage) As String
            Dim lector As New BarcodeReader()
            lector.Options.PossibleFormats = New List(Of BarcodeFormat) From {BarcodeFormat.QR_CODE}
            lector.Options.TryHarder = True
            Dim resultado As Result = lector.Decode(image.Imagen)
            If resultado Is Nothing Then
                Throw New ArgumentException("No se encontró un código QR legible en la imagen")
            End If
            Return resultado.Text
        End Function
    End Class

End Namespace

Namespace evvizo.QR.Codec.Data

    Public Class QRCodeBitmapImage
        Friend ReadOnly Imagen As Bitmap

        Public Sub New(image As Bitmap)
            Imagen = image
        End Sub
    End Class

End Namespace
