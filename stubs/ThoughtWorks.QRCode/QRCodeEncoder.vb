' Stand-in for ThoughtWorks.QRCode's QRCodeEncoder (not served): the members the program calls,
' handed on to the QRCoder package.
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
        Public Property QRCodeScale As Integer = 4
        Public Property QRCodeVersion As Integer = 7
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M

        ''' <summary>Draws Content in the set version; throws when it does not fit that version.</summary>
        Public Function Encode(Content As String) As System.Drawing.Bitmap
            Using Generator As New QRCodeGenerator()
                Using Data = Generator.CreateQrCode(Content, QRCodeGenerator.ECCLevel.M, forceUtf8:=QRCodeEncodeMode = ENCODE_MODE.BYTE, requestedVersion:=QRCodeVersion)
                    Using Code As New QRCoder.QRCode(Data)
                        Return Code.GetGraphic(QRCodeScale)
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
