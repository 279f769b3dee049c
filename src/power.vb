Imports System.Net
Module power
    Public set1, set2, set3, set4, set5, set6, set8, set9, copyright As String
#Region "api"
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
#End Region
    ''' <summary>
    ''' This must be set before GetPowerINI or GetINI is called. The update form sets it to set.ini
    ''' in the startup directory when it loads.
    ''' </summary>
    Public iniPath As String = ""
#Region "ini配置文件"
    ''' <summary>
    ''' Pads an unassigned string to 256 spaces so the API has a buffer to write into. It then keeps
    ''' only the text before the first null character the API leaves after the value. A missing key
    ''' returns lpDefault.
    ''' </summary>
    Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim sResult As String
        sResult = LSet(sResult, 256)
        GetPrivateProfileString(Section, AppName, lpDefault, sResult, Len(sResult), FileName)
        GetINI = Left(sResult, InStr(sResult, Chr(0)) - 1)
    End Function
    ''' <summary>
    ''' Returns the API's result, which is nonzero when the write succeeds. The file and section are
    ''' created if they do not exist yet.
    ''' </summary>
    Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        WriteINI = WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function

    ''' <summary>
    ''' Keys missing from the SYSTEM section come back as empty strings because the default passed
    ''' is "".
    ''' </summary>
    Sub GetPowerINI()
        set1 = GetINI("SYSTEM", "set1", "", iniPath)
        set2 = GetINI("SYSTEM", "set2", "", iniPath)
        set3 = GetINI("SYSTEM", "set3", "", iniPath)
        set4 = GetINI("SYSTEM", "set4", "", iniPath)
        set5 = GetINI("SYSTEM", "set5", "", iniPath)
        set6 = GetINI("SYSTEM", "set6", "", iniPath)
        set8 = GetINI("SYSTEM", "set8", "", iniPath)
        set9 = GetINI("SYSTEM", "set9", "", iniPath)
        copyright = GetINI("SYSTEM", "copyright", "", iniPath)
    End Sub
#End Region
#Region "自动更新"
    ''' <summary>
    ''' Streams the HTTP response to Filename, replacing any existing file, and updates Prog as
    ''' bytes arrive.
    ''' </summary>
    Sub DownFile(ByVal URL As String, ByVal Filename As String, ByVal Prog As ProgressBar)
        Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
        Using myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Dim lTotalSize As Long = myResponse.ContentLength
            ' ContentLength is -1 when the server sends no length, so the maximum starts at 0 and
            ' grows with the byte count.
            Prog.Maximum = Math.Max(lTotalSize, 0)
            Dim sChunks As System.IO.Stream = myResponse.GetResponseStream()
            Using sFile As New System.IO.FileStream(Filename, System.IO.FileMode.Create)
                Dim lBytesCount As Long = 0
                Dim iBytesSize As Integer
                ' VB array bounds are inclusive, so this buffer holds 1025 bytes.
                Dim sBuffer(1024) As Byte
                iBytesSize = sChunks.Read(sBuffer, 0, sBuffer.Length)
                While iBytesSize > 0
                    lBytesCount = iBytesSize + lBytesCount
                    ' Lets the form repaint and handle input during a download on the UI thread.
                    Application.DoEvents()
                    sFile.Write(sBuffer, 0, iBytesSize)
                    ' With an unknown length, raising Maximum first keeps Value from ever
                    ' exceeding it.
                    If lTotalSize < 0 Then Prog.Maximum = lBytesCount
                    Prog.Value = lBytesCount
                    iBytesSize = sChunks.Read(sBuffer, 0, sBuffer.Length)
                End While
                ' A response shorter than its declared length counts as a failed download. For
                ' example, 4000 of 5000 bytes throws, while an unknown length of -1 never does.
                If lBytesCount < lTotalSize Then Throw New System.IO.EndOfStreamException(URL)
                sFile.Close()
                sChunks.Close()
            End Using
        End Using
    End Sub
    '无跟踪
    Sub DownFile(ByVal URL As String, ByVal Filename As String)
        ' Same download as the progress-bar overload, with no progress display.
        Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(URL), HttpWebRequest)
        Using myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Dim lTotalSize As Long = myResponse.ContentLength
            Dim sChunks As System.IO.Stream = myResponse.GetResponseStream()
            Using sFile As New System.IO.FileStream(Filename, System.IO.FileMode.Create)
                Dim lBytesCount As Long = 0
                Dim iBytesSize As Integer
                Dim sBuffer(1024) As Byte
                iBytesSize = sChunks.Read(sBuffer, 0, sBuffer.Length)
                While iBytesSize > 0
                    lBytesCount = iBytesSize + lBytesCount
                    Application.DoEvents()
                    sFile.Write(sBuffer, 0, iBytesSize)
                    iBytesSize = sChunks.Read(sBuffer, 0, sBuffer.Length)
                End While
                If lBytesCount < lTotalSize Then Throw New System.IO.EndOfStreamException(URL)
                sFile.Close()
                sChunks.Close()
            End Using
        End Using
    End Sub

#End Region
End Module
