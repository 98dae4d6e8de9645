' Turns a file's shell-associated icon into a new bitmap stretched to the given size. It returns
' Nothing when the file is absent or when extracting the icon throws.
Imports System.Drawing

Module modIcons

'Usage example:
'
'    picIcon.Image = Icon_GetImageFromFile(txtFilePath.Text, picIcon.Width, picIcon.Height)
'

Public Function Icon_GetImageFromFile(ByVal FilePath As String, ByVal retWidth As Integer, ByVal retHeight As Integer) As Bitmap

Dim ico As Icon
Dim bmp As Bitmap

If System.IO.File.Exists(FilePath) = False Then
    Return Nothing
End If
       
Try
    ico = Icon.ExtractAssociatedIcon(FilePath)
Catch ex As Exception
    Return Nothing
End Try
    
    Using tmp As Bitmap = ico.ToBitmap
        ' The scaled result is a separate image that outlives tmp and ico.
        bmp = New Bitmap(tmp, retWidth, retHeight)
    End Using
    Icon_GetImageFromFile = bmp
    ico.Dispose()
    bmp = Nothing
    
End Function


End Module
