' Creates and checks a per-user settings file named JCAD2.ini, kept in the roaming
' application-data folder with G_INI_PATH appended. CREATE_INI makes the folder when needed and
' writes a [SYSTEM] section of default window and mode values. It writes only when the file is
' absent, so existing settings are kept. CHECK_INIFILE reports whether both the folder and the
' file exist. INIFILE builds the same full path.
Imports System.IO
Public Class CsIniCreate

    Private P_INIFILE As String

    Property INIFILE() As String
        Get
            ' The getter rebuilds the path on every read from the same pieces CREATE_INI and
            ' CHECK_INIFILE use, so all three refer to one file.
            P_INIFILE = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            P_INIFILE &= G_INI_PATH & "\JCAD2.ini"
            Return P_INIFILE
        End Get
        Set(ByVal value As String)
            P_INIFILE = value
        End Set
    End Property


    Public Function CREATE_INI() As Boolean
        Dim path As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        path &= G_INI_PATH

        If Not Directory.Exists(path) Then
            ' CreateDirectory also creates any missing parent folders.
            Directory.CreateDirectory(path)
        End If

        Dim PrFile As String = path & "\JCAD2.ini"
        ' FreeFile supplies an unused legacy file number for the FileOpen, PrintLine and FileClose
        ' calls below.
        Dim FileNo As Integer = FreeFile()
        Dim STR As String = ""

        ' Defaults are written only on first run; an existing file is left as it is.
        If File.Exists(PrFile) = False Then

            FileOpen(FileNo, PrFile, OpenMode.Output)

            STR = "[SYSTEM]"

            PrintLine(FileNo, STR)

            STR = "TOP=0"

            PrintLine(FileNo, STR)

            STR = "LEFT=0"

            PrintLine(FileNo, STR)

            STR = "WIDTH=800"

            PrintLine(FileNo, STR)

            STR = "HEIGHT=600"

            PrintLine(FileNo, STR)

            STR = "MODE=0"

            PrintLine(FileNo, STR)

            STR = "PROWIDTH=0.15"

            PrintLine(FileNo, STR)

            ' ファイルをクローズする 
            FileClose(FileNo)
        End If

        ' True is returned whether or not the file was written.
        Return True
    End Function

    Public Function CHECK_INIFILE() As Boolean
        Dim strIniPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        strIniPath &= G_INI_PATH

        ' A missing folder implies a missing file, so the file test is skipped.
        If Not Directory.Exists(strIniPath) Then
            Return False
        Else
            If Not File.Exists(strIniPath & "\JCAD2.ini") Then
                Return False
            Else
                Return True
            End If

        End If

    End Function

End Class
