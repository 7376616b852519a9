Imports System.IO

Namespace ComFunc

    Public Module MdlFile

        ''' <summary>
        ''' True when the file exists. With p_blnCreate, a missing file is created first.
        ''' </summary>
        Public Function IsFileExistsCreate(ByVal p_strPath As String, ByVal p_blnCreate As Boolean) As Boolean
            If Not File.Exists(p_strPath) AndAlso p_blnCreate Then
                File.Create(p_strPath).Dispose()
            End If
            Return File.Exists(p_strPath)
        End Function

    End Module

End Namespace
