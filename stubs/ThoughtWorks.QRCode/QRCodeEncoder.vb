' Stand-in for the ThoughtWorks QR code library (not served by the package registry): only the
' members Form1.DrawQR calls. The encoding is handed on to the QRCoder package.
Imports System.Drawing
Imports QRCoder

Namespace ThoughtWorks.QRCode.Codec

    Public Class QRCodeEncoder

        Public Enum ENCODE_MODE
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            M
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE = ENCODE_MODE.BYTE
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M
        Public Property QRCodeVersion As Integer = 7
        Public Property QRCodeScale As Integer = 4

        ''' <summary>
        ''' Draws each dark module as a black square of QRCodeScale pixels on white.
        ''' </summary>
        Public Function Encode(content As String) As Image
            Dim level = CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), QRCodeErrorCorrect.ToString()), QRCodeGenerator.ECCLevel)
            Dim modules = New QRCodeGenerator().CreateQrCode(content, level, False, False, QRCodeGenerator.EciMode.Default, QRCodeVersion).ModuleMatrix
            Dim image As New Bitmap(modules.Count * QRCodeScale, modules.Count * QRCodeScale)
            Using g = Graphics.FromImage(image)
                g.Clear(Color.White)
                For y = 0 To modules.Count - 1
                    For x = 0 To modules.Count - 1
                        If modules(y)(x) Then g.FillRectangle(Brushes.Black, x * QRCodeScale, y * QRCodeScale, QRCodeScale, QRCodeScale)
                    Next
                Next
            End Using
            Return image
        End Function
    End Class
End Namespace
