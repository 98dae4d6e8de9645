''' <summary>
''' Windows API values shared by the modules. A class rather than a Module, so that its CharSet
''' does not hide System.Runtime.InteropServices.CharSet in the DllImport attributes.
''' </summary>
Friend NotInheritable Class modWinAPI

    ''' <summary>
    ''' The lfCharSet / fdwCharSet value of a font; DEFAULT_CHARSET lets the font mapper pick the
    ''' character set from the face name.
    ''' </summary>
    Public Enum CharSet As Integer
        DEFAULT_CHARSET = 1
    End Enum

End Class
