Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class systemupdate
#Region "ini配置文件"
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim sResult As String
        sResult = LSet(sResult, 256)
        GetPrivateProfileString(Section, AppName, lpDefault, sResult, Len(sResult), FileName)
        ' Qualified because inside a Form, Left resolves to the form's Left position property.
        GetINI = Microsoft.VisualBasic.Left(sResult, InStr(sResult, Chr(0)) - 1)
    End Function
    Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        WriteINI = WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function
#End Region
#Region "SYSTEM自动更新"
    Public doc As New XmlDocument                 '定义XmlDocument对象
    Public rootnode As System.Xml.XmlElement '定义XmlDocument的根节点
    ''' <summary>
    ''' The manifest is downloaded here and overwrites any earlier copy.
    ''' </summary>
    Public strPathConfig As String = Application.StartupPath & "\copyright.xml"
    Private m_node As System.Xml.XmlNode
    Private m_node1 As System.Xml.XmlNode
    Private m_nodelist As System.Xml.XmlNodeList
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            Dim serverurl As String = GetINI("UPDATE", "url", "", iniPath)
            ProgressBar1.Value = 0
            DownFile(serverurl + "copyright.xml", strPathConfig, ProgressBar2)
            ProgressBar1.Value = 0
            doc.Load(strPathConfig)
            m_node = doc.SelectSingleNode("/UPDATE/copyright")
            ' This is a string comparison under Option Compare, not a numeric one. For example,
            ' "1.2" < "1.3" triggers an update.
            If copyright.Trim < m_node.InnerText.Trim Then
                m_nodelist = doc.SelectNodes("/UPDATE/filelist/file")
                ProgressBar1.Minimum = 0 '设置进度条最小值
                ' The outer bar counts files, while ProgressBar2 shows bytes of the current file.
                ProgressBar1.Maximum = m_nodelist.Count '设置进度条最大值
                Dim i As Integer = 0
                For Each m_node1 In m_nodelist
                    ProgressBar2.Value = 0
                    DownFile(serverurl + m_node1.InnerText.Trim, LocalUpdatePath(m_node1.InnerText.Trim), ProgressBar2)
                    i = i + 1
                    ProgressBar1.Value = i
                Next
                copyright = m_node.InnerText.Trim
                WriteINI("SYSTEM", "copyright", copyright, iniPath)
                MessageBox.Show("更新完毕!系统将自动结束,请重新登录！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Starts an executable from the startup directory, then exits this program.
                Shell(Application.StartupPath & "\关联网页弹窗屏蔽工具.exe", AppWinStyle.NormalFocus)
                Application.Exit()
            Else
                MessageBox.Show("不需要更新！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
            End If
        Catch
            MsgBox(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a manifest file name under the startup directory and rejects any name that escapes
    ''' it. For example, with base "C:\app\", the name "..\x.dll" becomes "C:\x.dll" and throws.
    ''' </summary>
    Private Function LocalUpdatePath(ByVal name As String) As String
        ' The trailing separator stops a sibling such as "C:\app2\" from passing the prefix check
        ' for "C:\app".
        Dim baseDir As String = Path.GetFullPath(Application.StartupPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim target As String = Path.GetFullPath(baseDir & name)
        If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException(name)
        End If
        Return target
    End Function
#End Region

    Private Sub systemupdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        iniPath = Application.StartupPath & "\set.ini"
        GetPowerINI()
    End Sub
End Class
