Imports System.IO

''' <summary>
''' A small XML file of key/value pairs: &lt;appSettings&gt;&lt;add key="" value=""/&gt;&lt;/appSettings&gt;.
''' </summary>
Public Class ConfigSetting

    Private ReadOnly m_strFilePath As String

    ''' <summary>
    ''' With p_blnUserFolder the file is in the per-user folder LocalApplicationData\COMLIBRARY,
    ''' else in the base directory. A missing file does not throw.
    ''' </summary>
    Public Sub New(ByVal p_strFileName As String, ByVal p_blnUserFolder As Boolean)
        Dim strFolder As String = AppDomain.CurrentDomain.BaseDirectory
        If p_blnUserFolder Then
            strFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "COMLIBRARY")
        End If
        m_strFilePath = Path.Combine(strFolder, p_strFileName)
    End Sub

    ''' <summary>
    ''' A missing file or key reads as "".
    ''' </summary>
    Public Function GetValue(ByVal p_strKey As String) As String
        Dim xelItem As XElement = FindItem(LoadConfig(), p_strKey)
        If xelItem Is Nothing Then Return ""
        Return If(xelItem.@value, "")
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key, and writes the file, creating it.
    ''' </summary>
    Public Sub SetValue(ByVal p_strKey As String, ByVal p_strValue As String)
        Dim xdcConfig As XDocument = LoadConfig()
        Dim xelItem As XElement = FindItem(xdcConfig, p_strKey)
        If xelItem Is Nothing Then
            xelItem = <add key=<%= p_strKey %>/>
            xdcConfig.Root.Add(xelItem)
        End If
        xelItem.@value = If(p_strValue, "")
        Directory.CreateDirectory(Path.GetDirectoryName(m_strFilePath))
        xdcConfig.Save(m_strFilePath)
    End Sub

    Private Function LoadConfig() As XDocument
        If File.Exists(m_strFilePath) Then
            Return XDocument.Load(m_strFilePath)
        End If
        Return New XDocument(<appSettings/>)
    End Function

    Private Function FindItem(ByVal p_xdcConfig As XDocument, ByVal p_strKey As String) As XElement
        Return p_xdcConfig.Root.<add>.FirstOrDefault(Function(xel) xel.@key = p_strKey)
    End Function

End Class
