Namespace Vision
''' <summary>
''' The type of the pixels of an image.
''' </summary>
Public Enum ImageType
    Rgb32
    Grayscale8
End Enum

''' <summary>
''' The information of an image.
''' </summary>
<Flags>
Public Enum InfoTypes
    None = 0
    Alpha = 1
    Palette = 2
    Mono8 = 4
End Enum

''' <summary>
''' A 32-bit colour. Two values are equal when their red, green and blue channels are equal.
''' </summary>
Public Structure Rgb32Value
    Private ReadOnly ColorT As System.Drawing.Color

    Public Shared ReadOnly BlackColor As New Rgb32Value(System.Drawing.Color.Black)
    Public Shared ReadOnly WhiteColor As New Rgb32Value(System.Drawing.Color.White)
    Public Shared ReadOnly GreenColor As New Rgb32Value(System.Drawing.Color.Lime)

    Public Sub New(color As System.Drawing.Color)
        ColorT = color
    End Sub

    Public Sub New(value As PixelValue)
        ColorT = value.Color.Color
    End Sub

    Public ReadOnly Property Color As System.Drawing.Color
        Get
            Return ColorT
        End Get
    End Property

    ''' <summary>
    ''' Each channel inverted (255 - c), opaque.
    ''' </summary>
    Public ReadOnly Property ComplementaryColor As Rgb32Value
        Get
            Return New Rgb32Value(System.Drawing.Color.FromArgb(255 - ColorT.R, 255 - ColorT.G, 255 - ColorT.B))
        End Get
    End Property

    Public Shared Operator =(a As Rgb32Value, b As Rgb32Value) As Boolean
        Return a.ColorT.R = b.ColorT.R AndAlso a.ColorT.G = b.ColorT.G AndAlso a.ColorT.B = b.ColorT.B
    End Operator

    Public Shared Operator <>(a As Rgb32Value, b As Rgb32Value) As Boolean
        Return Not a = b
    End Operator
End Structure

''' <summary>
''' The value of one pixel.
''' </summary>
Public Class PixelValue
    Public Sub New(color As Rgb32Value)
        Me.Color = color
    End Sub

    Public ReadOnly Property Color As Rgb32Value

    ''' <summary>
    ''' The luminance of the colour, 0 to 255, rounded down.
    ''' </summary>
    Public ReadOnly Property Grayscale As Byte
        Get
            Dim c = Color.Color
            Return CByte((299 * CInt(c.R) + 587 * CInt(c.G) + 114 * CInt(c.B)) \ 1000)
        End Get
    End Property
End Class

''' <summary>
''' A row of pixel values.
''' </summary>
Public Class PixelValue1D
    Public Sub New(color As Rgb32Value())
        Me.Color = color
    End Sub

    Public ReadOnly Property Color As Rgb32Value()

    ''' <summary>
    ''' The mean of each channel, rounded; black for an empty row.
    ''' </summary>
    Public ReadOnly Property Average As Rgb32Value
        Get
            If Color.Length = 0 Then Return Rgb32Value.BlackColor
            Dim a, r, g, b As Long
            For Each v In Color
                a += v.Color.A : r += v.Color.R : g += v.Color.G : b += v.Color.B
            Next
            Dim n = Color.Length
            Return New Rgb32Value(System.Drawing.Color.FromArgb(CInt(a / n), CInt(r / n), CInt(g / n), CInt(b / n)))
        End Get
    End Property
End Class

''' <summary>
''' A two-dimensional array of pixel values, indexed (row, column).
''' </summary>
Public Class PixelValue2D
    Public Sub New(color As Rgb32Value(,))
        Me.Color = color
    End Sub

    Public ReadOnly Property Color As Rgb32Value(,)
End Class

''' <summary>
''' Pixel access to a bitmap. Between LockBits and UnlockBits the calling thread holds the bitmap,
''' so no other thread's PointBitmap reads or writes it meanwhile.
''' </summary>
Friend Class PointBitmap
    Private ReadOnly Source As Bitmap

    Public Sub New(bitmap As Bitmap)
        Source = bitmap
    End Sub

    Public Sub LockBits()
        System.Threading.Monitor.Enter(Source)
    End Sub

    Public Sub UnlockBits()
        System.Threading.Monitor.Exit(Source)
    End Sub

    Public Function GetPixel(x As Integer, y As Integer) As Rgb32Value
        Return New Rgb32Value(Source.GetPixel(x, y))
    End Function

    Public Sub SetPixel(x As Integer, y As Integer, color As Rgb32Value)
        Source.SetPixel(x, y, color.Color)
    End Sub
End Class
End Namespace
