''' <summary>
''' One row of a ribbon definition.
''' </summary>
Public Class RIBBON
    Public Property KIND As Integer?
    Public Property ID As String
    Public Property CAPTION As String
    Public Property IMAGE As String
    Public Property TOOL As String
End Class

''' <summary>
''' One row of a ribbon definition, with its value.
''' </summary>
Public Class RIBBONITEM
    Public Property KIND As Integer?
    Public Property ID As String
    Public Property CAPTION As String
    Public Property IMAGE As String
    Public Property TOOL As String
    Public Property VALUE As String
End Class
