Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class UserProgressBar
    Inherits Control

    ''' <summary>
    ''' Range and value are unsigned; the fraction is computed in Double, so a value below Minimum
    ''' gives a negative part instead of wrapping around.
    ''' </summary>
    Private min As UInt32
    Private max As UInt32
    Private CurVal As UInt32
    Private orient As OrientationEnum
    ''' <summary>
    ''' The bitmap being drawn; once drawing succeeds it becomes BackgroundImage, which the Stretch
    ''' layout scales to the control.
    ''' </summary>
    Private Pimg As Bitmap
    Private Gr As Graphics
    Private Fclr As Color
    Private WrText As WrittenTextEnum
    Private FS As FillStyleEnum


    ''' <summary>
    ''' Each property assignment below redraws; the final call renders once every default is in
    ''' place.
    ''' </summary>
    Sub New()
        MyBase.New

        Minimum = 0
        Maximum = 100
        CurrentValue = 0
        WrText = WrittenTextEnum.PercentageWithSumbol
        ProgressOrientation = OrientationEnum.Horisontal
        Me.Size = New System.Drawing.Size(100, 23)
        Me.BackgroundImageLayout = ImageLayout.Stretch
        Me.FillColor = Color.Green
        Me.BackColor = SystemColors.Window
        FillStyle = FillStyleEnum.Solid
        DrawProgress()
    End Sub

    Enum OrientationEnum
        Horisontal
        Vertical
    End Enum

    Enum WrittenTextEnum
        Text
        Percentage
        PercentageWithSumbol
        PartOfOne
        None
    End Enum

    Enum FillStyleEnum
        Solid
        Texture
    End Enum

    ''' <summary>
    ''' Every setter stores the value and redraws at once, so setting several properties redraws
    ''' once per property.
    ''' </summary>
    Public Property Minimum() As UInt32
        Get
            Return min
        End Get
        Set(ByVal value As UInt32)
            min = value
            DrawProgress()
        End Set
    End Property

    Public Property Maximum() As UInt32
        Get
            Return max
        End Get
        Set(ByVal value As UInt32)
            max = value
            DrawProgress()
        End Set
    End Property

    Public Property CurrentValue() As UInt32
        Get
            Return CurVal
        End Get
        Set(ByVal value As UInt32)
            CurVal = value
            DrawProgress()
        End Set
    End Property

    Public Property ProgressOrientation() As OrientationEnum
        Get
            Return orient
        End Get
        Set(ByVal value As OrientationEnum)
            orient = value
            DrawProgress()
        End Set
    End Property

    Public Property FillColor() As Color
        Get
            Return Fclr
        End Get
        Set(ByVal value As Color)
            Fclr = value
            DrawProgress()
        End Set
    End Property

    Public Property WrittenText() As WrittenTextEnum
        Get
            Return WrText
        End Get
        Set(ByVal value As WrittenTextEnum)
            WrText = value
            DrawProgress()
        End Set
    End Property

    Public Property FillStyle() As FillStyleEnum
        Get
            Return FS
        End Get
        Set(ByVal value As FillStyleEnum)
            FS = value
            DrawProgress()
        End Set
    End Property

    ''' <summary>
    ''' Renders fill and caption into a fresh bitmap and swaps it in as the background; any
    ''' exception, such as a bitmap of zero width, is swallowed and the previous image stays shown.
    ''' </summary>
    Private Sub DrawProgress()
        Try
            ' A bitmap made by a resize and not yet shown is released before the next one is made.
            If Pimg IsNot BackgroundImage Then Pimg.Dispose()
            Pimg = New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
            Gr = Graphics.FromImage(Pimg)
            Gr.CompositingQuality = CompositingQuality.HighQuality
            Gr.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            Dim Fbrush As Brush
            If FillStyle = FillStyleEnum.Solid Then
                Fbrush = New SolidBrush(Me.FillColor)
            Else
                If ProgressOrientation = OrientationEnum.Horisontal Then
                    Using texture As Bitmap = My.Resources.hozpb
                        Fbrush = New TextureBrush(texture)
                    End Using
                Else
                    Using texture As Bitmap = My.Resources.verpb
                        Fbrush = New TextureBrush(texture)
                    End Using
                End If
            End If
            ' The filled part of the range from Minimum to Maximum.
            Dim part As Double = (CDbl(CurVal) - min) / (CDbl(max) - min)
            Dim Frect As Rectangle
            ' With Minimum 0, Maximum 200 and value 50, part is 0.25, so on a 100-pixel-wide
            ' control the horizontal fill is 25 pixels wide.
            If ProgressOrientation = OrientationEnum.Horisontal Then
                Frect = New Rectangle(0, 0, part * Me.Width, Me.Height)
            Else
                ' Vertical fill grows up from the bottom edge: height 100 and part 0.3 give a
                ' rectangle starting at y 70 with height 30.
                Frect = New Rectangle(0, Me.Height - CInt(part * Me.Height), Me.Width, part * Me.Height)
            End If
            Gr.FillRectangle(Fbrush, Frect)
            Fbrush.Dispose()
            Dim drawText As String = String.Empty
            ' CInt rounds halves to even, so part 0.125 shows 12, not 13; PartOfOne shows two
            ' decimals, e.g. 0.25, and Text shows the control's own Text.
            Select Case WrittenText
                Case WrittenTextEnum.None
                    drawText = String.Empty
                Case WrittenTextEnum.PartOfOne
                    drawText = Math.Round(part, 2)
                Case WrittenTextEnum.Percentage
                    drawText = CInt(part * 100)
                Case WrittenTextEnum.PercentageWithSumbol
                    drawText = CInt(part * 100) & "%"
                Case WrittenTextEnum.Text
                    drawText = Text
            End Select
            Dim sf As New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            ' Vertical bars draw the caption in vertical text direction along the bar.
            If ProgressOrientation = OrientationEnum.Vertical Then sf.FormatFlags = StringFormatFlags.DirectionVertical
            Using textBrush As New SolidBrush(ForeColor)
                Gr.DrawString(drawText, Font, textBrush, New Rectangle(0, 0, Me.Width, Me.Height), sf)
            End Using
            sf.Dispose()
            Gr.Dispose()
            ' The new image is assigned before the old one is disposed, so the control never holds
            ' a disposed background.
            Dim shown As Image = BackgroundImage
            BackgroundImage = Pimg
            If shown IsNot Nothing Then shown.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Size, color and font changes all redraw; a positive size is checked first because Bitmap
    ''' rejects zero dimensions.
    ''' </summary>
    Private Sub UserProgressBar_Changed(ByVal sender As Object, ByVal e As EventArgs) _
            Handles Me.Resize, Me.ForeColorChanged, Me.FontChanged, Me.BackColorChanged
        If Me.Width > 0 And Me.Height > 0 Then Pimg = New Bitmap(Me.Width, Me.Height, Imaging.PixelFormat.Format32bppArgb)
        DrawProgress()
    End Sub

End Class
