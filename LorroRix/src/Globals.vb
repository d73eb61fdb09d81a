Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Shared pieces of the Outlook dialogs: the list icons, the add-in's registry key and small
''' helpers.
''' </summary>
Public Module Globals

    Public ReadOnly UnknownIcon As BitmapImage = GetListIcon("LISTICONUnknown")
    Public ReadOnly ImageIcon As BitmapImage = GetListIcon("LISTICONImage")
    Public ReadOnly MovieIcon As BitmapImage = GetListIcon("LISTICONMovie")
    Public ReadOnly AudioIcon As BitmapImage = GetListIcon("LISTICONAudio")
    Public ReadOnly WebPageIcon As BitmapImage = GetListIcon("LISTICONHTML")
    Public ReadOnly ExcelIcon As BitmapImage = GetListIcon("LISTICONExcel")
    Public ReadOnly MailIcon As BitmapImage = GetListIcon("LISTICONMail")
    Public ReadOnly WordIcon As BitmapImage = GetListIcon("LISTICONWord")
    Public ReadOnly PDFIcon As BitmapImage = GetListIcon("LISTICONPDF")
    Public ReadOnly PowerpointIcon As BitmapImage = GetListIcon("LISTICONPowerpoint")

    ''' <summary>
    ''' Loads one of the PNGs embedded under its own file name. Frozen, so any thread may show it.
    ''' </summary>
    Private Function GetListIcon(ByVal sName As String) As BitmapImage
        Dim oImage As New BitmapImage
        oImage.BeginInit()
        oImage.CacheOption = BitmapCacheOption.OnLoad
        oImage.StreamSource = GetType(Globals).Assembly.GetManifestResourceStream(sName & ".png")
        oImage.EndInit()
        oImage.Freeze()
        Return oImage
    End Function

    ''' <summary>
    ''' HKCU\Software\Evlavel\KHOUTL, each level opened for writing or created when missing.
    ''' Nothing when a level can be neither opened nor created.
    ''' </summary>
    Public Function GetKHOUTLRegistryKey() As RegistryKey
        Dim oKey As RegistryKey = Registry.CurrentUser
        For Each sName As String In {"Software", "Evlavel", "KHOUTL"}
            Dim oSubKey As RegistryKey = Nothing
            Try
                oSubKey = oKey.OpenSubKey(sName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                ' Don't care about error
            End Try
            If oSubKey Is Nothing Then
                Try
                    oSubKey = oKey.CreateSubKey(sName, RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            If oSubKey Is Nothing Then Return Nothing
            If oKey IsNot Registry.CurrentUser Then oKey.Close()
            oKey = oSubKey
        Next
        Return oKey
    End Function

    ''' <summary>
    ''' Nothing and DBNull give "", anything else its text.
    ''' </summary>
    Public Function CheckString(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString()
    End Function

    ''' <summary>
    ''' What the preview pane should show: the local copy when it exists, else the UNC path, else
    ''' the document's own path, else about:blank. The current Uri is kept when it already shows
    ''' that, so the pane does not reload.
    ''' </summary>
    Public Function GetPreviewDoc(ByVal sTemp As String, ByVal sDoc As String, ByVal sUNC As String, ByVal oCurrentUri As Uri) As Uri
        Dim oUri As New Uri("about:blank")
        If File.Exists(sTemp) Then
            oUri = New Uri(sTemp)
        ElseIf File.Exists(sUNC) Then
            oUri = New Uri(sUNC)
        ElseIf File.Exists(sDoc) Then
            oUri = New Uri(sDoc)
        End If
        If oUri.Equals(oCurrentUri) Then Return oCurrentUri
        Return oUri
    End Function

End Module
