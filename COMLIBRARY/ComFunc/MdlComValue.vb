Imports System.IO

Namespace ComFunc

    Public Module MdlComValue

        ''' <summary>
        ''' The image folder: Images under the application's base directory.
        ''' </summary>
        Public Function GetImageFilePath() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Images")
        End Function

    End Module

End Namespace
