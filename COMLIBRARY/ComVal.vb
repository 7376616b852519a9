''' <summary>
''' Values that the program using the library sets.
''' </summary>
Public Module ComVal

    Public Structure STC_WINDOW_INFO
        Public strAssenbly As String
        Public strClass As String
    End Structure

    ''' <summary>
    ''' The program's windows. ComRibbon keys its saved state by the first entry.
    ''' </summary>
    Public ReadOnly WindowInfomations As New List(Of STC_WINDOW_INFO)

End Module
