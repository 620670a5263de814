' The exports' and charts' file helpers for the places where Mono differs from Windows.
Friend Module Datoteke

    ''' <summary>
    ''' Opens a saved export the way Process.Start(file) does on Windows: in the program registered
    ''' for its type. Mono starts only executables that way; there the desktop's opener (xdg-open)
    ''' gets the file, and where the machine has none the export stays saved and the job ends as on
    ''' Windows.
    ''' </summary>
    Friend Sub OtvoriDatoteku(ByVal putanja As String)
        Try
            Process.Start(putanja)
        Catch ex As System.ComponentModel.Win32Exception When Environment.OSVersion.Platform = PlatformID.Unix
            Try
                Process.Start(New ProcessStartInfo("xdg-open", """" & putanja & """") With {.UseShellExecute = False})
            Catch ex2 As System.ComponentModel.Win32Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The folder where the charts put their temporary image: the Internet cache, or the temporary
    ''' folder where the system has no Internet cache (Mono gives an empty path).
    ''' </summary>
    Friend Function DajInternetCache() As String
        Dim put As String = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
        If put.Length = 0 Then put = IO.Path.GetTempPath.TrimEnd(IO.Path.DirectorySeparatorChar)
        Return put
    End Function

End Module
