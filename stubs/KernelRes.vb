' Stand-in for the host program (the web-page designer): helpers of its LMWebCreatorKernelRes11,
' LMWebCreatorCommon and LMUtilRes11 libraries that the plug-in calls.
Namespace LMWebCreatorKernelRes11
    Public Class HSL
        ''' <summary>Hue, saturation and lightness, each 0–1, to an opaque colour.</summary>
        Public Shared Function ToRGB(ByVal h As Double, ByVal s As Double, ByVal l As Double) As Color
            Dim q As Double = If(l < 0.5, l * (1 + s), l + s - l * s)
            Dim p As Double = 2 * l - q
            Return Color.FromArgb(Channel(p, q, h + 1 / 3), Channel(p, q, h), Channel(p, q, h - 1 / 3))
        End Function

        Private Shared Function Channel(ByVal p As Double, ByVal q As Double, ByVal t As Double) As Integer
            If t < 0 Then t += 1
            If t > 1 Then t -= 1
            Dim v As Double = p
            If t < 1 / 6 Then
                v = p + (q - p) * 6 * t
            ElseIf t < 1 / 2 Then
                v = q
            ElseIf t < 2 / 3 Then
                v = p + (q - p) * (2 / 3 - t) * 6
            End If
            Return CInt(Math.Round(v * 255))
        End Function
    End Class

    Public Class VBHelpers
        ''' <summary>
        ''' A freshly written tmpFile replaces filename only when their bytes differ, so an unchanged
        ''' file keeps its date; the web path of filename is returned.
        ''' </summary>
        Public Function OptimiseFileCompare(ByVal kernel As LMHypKernelWrp11.CLMKernel, ByVal filename As String, ByVal tmpFile As String) As String
            If IO.File.Exists(tmpFile) Then
                If Not (IO.File.Exists(filename) AndAlso IO.File.ReadAllBytes(filename).SequenceEqual(IO.File.ReadAllBytes(tmpFile))) Then
                    IO.File.Copy(tmpFile, filename, True)
                End If
                IO.File.Delete(tmpFile)
            End If
            Return kernel.FileToRelatifPathWeb(filename)
        End Function
    End Class

    Public Module KernelHelpers
        ''' <summary>The host styles its panels' controls here; the stand-in leaves them as built.</summary>
        Public Sub LMInitControls(ByVal controls As Control.ControlCollection, ByVal kernel As LMHypKernelWrp11.CLMKernel)
        End Sub

        Public Function IsExternalLink(ByVal link As String) As Boolean
            Dim l As String = link.ToLower()
            Return l.StartsWith("http://") Or l.StartsWith("https://") Or l.StartsWith("ftp://") Or l.StartsWith("www.")
        End Function
    End Module
End Namespace

Namespace LMWebCreatorCommon
    Public Class PathUtilities
        ''' <summary>1: a local file; 2: a URL; 4: a file on a network share.</summary>
        Public Shared Function GetFileLocation(ByVal path As String) As Integer
            If path.StartsWith("\\") Then Return 4
            If path.Contains("://") Or path.ToLower().StartsWith("www.") Then Return 2
            Return 1
        End Function
    End Class
End Namespace

Namespace LMUtilRes11
    ''' <summary>A font as the host stores it: face, height (negative: pixels), weight, style and colour.</summary>
    Public Class CLogFont
        Public lfFaceName As String
        Public lfHeight As Integer
        Public lfWeight As Integer
        Public lfItalic As Integer
        Public lfUnderline As Integer
        Public col As Color = Color.Black

        Public Sub New(ByVal face As String, ByVal height As Integer, ByVal weight As Integer)
            lfFaceName = face
            lfHeight = height
            lfWeight = weight
        End Sub

        ''' <summary>"face height weight italic underline r g b", with "~" for the spaces in the face.</summary>
        Public Property fontcolorStr() As String
            Get
                Return String.Join(" ", lfFaceName.Replace(" ", "~"), lfHeight, lfWeight, lfItalic, lfUnderline, col.R, col.G, col.B)
            End Get
            Set(ByVal value As String)
                Dim s() As String = value.Split(" "c)
                lfFaceName = s(0)
                lfHeight = CInt(s(1)) : lfWeight = CInt(s(2)) : lfItalic = CInt(s(3)) : lfUnderline = CInt(s(4))
                col = Color.FromArgb(CInt(s(5)), CInt(s(6)), CInt(s(7)))
            End Set
        End Property

        Public Function CreateFont() As Font
            Dim style As FontStyle = If(lfWeight >= 700, FontStyle.Bold, FontStyle.Regular)
            If lfItalic = 1 Then style = style Or FontStyle.Italic
            If lfUnderline = 1 Then style = style Or FontStyle.Underline
            Return New Font(lfFaceName.Replace("~", " "), Math.Abs(lfHeight), style, GraphicsUnit.Pixel)
        End Function
    End Class

    Public Class LMPathBox
        Inherits TextBox
    End Class

    ''' <summary>A separator line.</summary>
    Public Class LMShadowLine
        Inherits Control
        Public Sub New()
            BackColor = SystemColors.ControlDark
        End Sub
    End Class
End Namespace

Namespace Elegant.Ui
    ' Stand-in for a third-party control library that no registry serves.
    Public Class Label
        Inherits System.Windows.Forms.Label
    End Class
End Namespace
