Imports System.IO

Friend Module ResCode

    ''' <summary>
    ''' A PNG embedded under its file name, taking "name.culture.png" (for example
    ''' "LISTICONWord.de-DE.png") before "name.png". Nothing when neither is there. The image is
    ''' frozen, so any thread may show it.
    ''' </summary>
    Public Function GetPNGBitmapImage(ByVal sName As String, ByVal sCulture As String) As BitmapImage
        Dim oAssembly As Reflection.Assembly = GetType(ResCode).Assembly
        Dim oStream As Stream = Nothing
        If Not String.IsNullOrEmpty(sCulture) Then oStream = oAssembly.GetManifestResourceStream(sName & "." & sCulture & ".png")
        If oStream Is Nothing Then oStream = oAssembly.GetManifestResourceStream(sName & ".png")
        If oStream Is Nothing Then Return Nothing

        Dim oImage As New BitmapImage
        Using oStream
            oImage.BeginInit()
            oImage.CacheOption = BitmapCacheOption.OnLoad
            oImage.StreamSource = oStream
            oImage.EndInit()
        End Using
        oImage.Freeze()
        Return oImage
    End Function

End Module
