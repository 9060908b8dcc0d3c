' Recolors a bitmap in place with the current theme's contrast background color, keeping each
' pixel's alpha byte. This suits single-color icons that must follow the phone theme.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

<System.Diagnostics.DebuggerStepThrough()>
Public Class ThemeHelper

    Public Shared Sub ColorizeAsContrast(bmp As WriteableBitmap)
        Dim ContrastColor = DirectCast(Application.Current.Resources("PhoneContrastBackgroundColor"), Color)

        Dim x As Integer
        For x = 0 To bmp.Pixels.Length - 1
            ' Pixels equal to 0 are left untouched. Every other pixel keeps its top alpha byte and
            ' takes its red, green and blue bytes from the theme color.
            If bmp.Pixels(x) <> 0 Then
                bmp.Pixels(x) = (bmp.Pixels(x) And &HFF000000) Or _
                                 (CInt(ContrastColor.R) << 16) Or _
                                 (CInt(ContrastColor.G) << 8) Or _
                                 (ContrastColor.B)
            End If
        Next
    End Sub

End Class
