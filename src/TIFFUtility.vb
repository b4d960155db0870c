Imports System.Drawing.Imaging
Imports System.IO

Namespace CSAImaging
    ''' <summary>
    ''' Splits a multi-page TIFF into one file per page where ProcessBDImages looks for them: in
    ''' outputFolder, named by the part of srcFolder after its first backslash, "-", the page number
    ''' in four digits counting from startPage, and ".tif" ("Death\12345", page 3: 12345-0003.tif).
    ''' </summary>
    Public Class TIFFUtility
        Public Sub SplitMultiPageTiff(ByVal sourceFile As String, ByVal srcFolder As String, ByVal startPage As Integer, ByVal outputFolder As String)
            Dim pageName As String = outputFolder & srcFolder.Substring(srcFolder.IndexOf("\") + 1) & "-"
            ' GDI+ under Mono (libgdiplus) takes the path as given, so "\" becomes the local separator.
            Using img As Image = Image.FromFile(LocalPath(sourceFile))
                For i = 0 To img.GetFrameCount(FrameDimension.Page) - 1
                    img.SelectActiveFrame(FrameDimension.Page, i)
                    ' A copy of the frame holds that page alone; libgdiplus saves every frame of img.
                    Using page As New Bitmap(img)
                        page.Save(LocalPath(pageName & (startPage + i).ToString.PadLeft(4, "0"c) & ".tif"), ImageFormat.Tiff)
                    End Using
                Next
            End Using
        End Sub

        Private Shared Function LocalPath(ByVal p As String) As String
            Return p.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Class
End Namespace
