' Stand-in for Gma.QrCodeNet (QrCode.Net, not served here): ZXing.Net makes the QR matrix, System.Drawing draws it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common
Imports ZxLevel = ZXing.QrCode.Internal.ErrorCorrectionLevel

Namespace Gma.QrCodeNet.Encoding
    Public Enum ErrorCorrectionLevel
        L
        M
        Q
        H
    End Enum

    Public Class QrCode
        ''' <summary>
        ''' The matrix here is ZXing's BitMatrix, unlike the real library, whose QrCode carries a
        ''' matrix of its own BitMatrix type.
        ''' </summary>
        Public Property Matrix As BitMatrix
    End Class

    Public Class QrEncoder
        Private ReadOnly level As ErrorCorrectionLevel
        Public Sub New(level As ErrorCorrectionLevel)
            Me.level = level
        End Sub
        Public Function Encode(content As String) As QrCode
            Dim hints As New Dictionary(Of EncodeHintType, Object) From {
                {EncodeHintType.ERROR_CORRECTION, {ZxLevel.L, ZxLevel.M, ZxLevel.Q, ZxLevel.H}(level)}, {EncodeHintType.MARGIN, 0}}
            ' Size 0 gives one cell per module and no quiet zone: the renderer adds both.
            Return New QrCode With {.Matrix = New ZXing.QrCode.QRCodeWriter().encode(content, BarcodeFormat.QR_CODE, 0, 0, hints)}
        End Function
    End Class
End Namespace

Namespace Gma.QrCodeNet.Encoding.Windows.Render
    Public Enum QuietZoneModules
        Zero = 0
        Two = 2
        Four = 4
    End Enum

    Public Interface ISizeCalculation
        ReadOnly Property ModuleSize As Integer
        ReadOnly Property QuietZone As Integer
    End Interface

    Public Class FixedModuleSize
        Implements ISizeCalculation
        Public ReadOnly Property ModuleSize As Integer Implements ISizeCalculation.ModuleSize
        Public ReadOnly Property QuietZone As Integer Implements ISizeCalculation.QuietZone
        Public Sub New(moduleSize As Integer, quietZoneModules As QuietZoneModules)
            Me.ModuleSize = moduleSize
            QuietZone = quietZoneModules
        End Sub
    End Class

    Public Class GraphicsRenderer
        Private ReadOnly size As ISizeCalculation, dark As Brush, light As Brush
        Public Sub New(size As ISizeCalculation, darkBrush As Brush, lightBrush As Brush)
            Me.size = size : dark = darkBrush : light = lightBrush
        End Sub
        Public Sub WriteToStream(matrix As BitMatrix, format As ImageFormat, stream As System.IO.Stream)
            Dim m = size.ModuleSize, q = size.QuietZone, side = (matrix.Width + 2 * q) * m
            Using bmp As New Bitmap(side, side), g = Graphics.FromImage(bmp)
                g.FillRectangle(light, 0, 0, side, side)
                For y = 0 To matrix.Height - 1
                    For x = 0 To matrix.Width - 1
                        If matrix(x, y) Then g.FillRectangle(dark, (x + q) * m, (y + q) * m, m, m)
                    Next
                Next
                bmp.Save(stream, format)
            End Using
        End Sub
    End Class
End Namespace
