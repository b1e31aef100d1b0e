' Measures the pixel extent of rendered text. It draws the text in white onto a transparent
' scratch bitmap that is MaxWidth wide and one font height tall. It then scans inward from each
' edge for the first pixel whose blue component is 255. Left and top are reported one pixel before
' the first lit column or row, and right and bottom at the last lit one, so the Point holds the
' lit width in X and the height in Y. Text past MaxWidth is clipped and does not count.
Imports System.Drawing.Text

Public NotInheritable Class TTextWidth
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Fontsize is converted with CSng using the current culture, and the temporary Font is
    ''' disposed after measuring.
    ''' </summary>
    Public Shared Function GetWidth(ByVal Text As String, ByVal FamilyName As String, ByVal Fontsize As String, ByVal MaxWidth As Integer) As Point
        Using f As New Font(FamilyName, CSng(Fontsize))
            Return GetWidth(Text, f, MaxWidth)
        End Using
    End Function

    Public Shared Function GetWidth(ByVal Text As String, ByVal Font As Font, ByVal MaxWidth As Integer) As Point
        Text = Trim(Text)
        ' Text that is whitespace-only or Nothing yields (0, 0) without drawing.
        If Text = "" Then
            GetWidth = New Point(0, 0)
            Exit Function
        End If

        Dim MaxHeight As Integer
        MaxHeight = Font.Height

        Dim bmp As Bitmap
        bmp = New Bitmap(MaxWidth, MaxHeight)
        Dim gfx As Graphics
        gfx = Graphics.FromImage(bmp)

        Try
            Using br As Brush = New SolidBrush(Color.FromArgb(255, 255, 255))
                gfx.DrawString(Text, Font, br, 0, 0)
            End Using

            Dim iLeft, iRight, iTop, iBottom As Integer
            iLeft = GetLeft(bmp, MaxWidth, MaxHeight)
            iRight = GetRight(bmp, MaxWidth, MaxHeight)
            iTop = GetTop(bmp, MaxWidth, MaxHeight)
            iBottom = GetBottom(bmp, MaxWidth, MaxHeight)

            ' Example: lit columns 3 to 10 give left 2 and right 10, so the width is 8.
            GetWidth = New Point(iRight - iLeft, iBottom - iTop)

            Exit Function
        Finally
            ' The Finally block also runs on the Exit Function path, so the bitmap and Graphics
            ' are released after every measurement.
            gfx.Dispose()
            bmp.Dispose()
        End Try
    End Function

    Private Shared Function GetRight(ByVal bmp As Bitmap, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
        Dim x As Integer = MaxWidth - 1
        While x >= 0
            Dim y As Integer = 0
            While y <= MaxHeight - 1
                Dim Color As Color = bmp.GetPixel(x, y)
                If Color.B = 255 Then Return x
                y += 1
            End While
            x += -1
        End While
        ' With no lit pixel every scan returns 0, so a blank drawing yields (0, 0).
        Return 0
    End Function

    Private Shared Function GetLeft(ByVal bmp As Bitmap, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
        Dim x As Integer = 0
        Dim y As Integer
        While x <= MaxWidth - 1
            y = 0
            While y <= MaxHeight - 1
                Dim Color As Color = bmp.GetPixel(x, y)
                If Color.B = 255 Then Return x - 1
                y += 1
            End While
            x += 1
        End While
        Return 0
    End Function

    Private Shared Function GetTop(ByVal bmp As Bitmap, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
        Dim y As Integer = 0
        Dim x As Integer
        While y <= MaxHeight - 1
            x = 0
            While x <= MaxWidth - 1
                Dim Color As Color = bmp.GetPixel(x, y)
                If Color.B = 255 Then Return y - 1
                x += 1
            End While
            y += 1
        End While
        Return 0
    End Function

    Private Shared Function GetBottom(ByVal bmp As Bitmap, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
        Dim y As Integer = MaxHeight - 1
        While y >= 0
            Dim x As Integer = 0
            While x <= MaxWidth - 1
                Dim Color As Color = bmp.GetPixel(x, y)
                If Color.B = 255 Then Return y
                x += 1
            End While
            y += -1
        End While
        Return 0
    End Function

End Class
