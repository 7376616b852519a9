Imports System.Windows
Public Class ComRibbonRoot
    ''' <summary>
    ''' Loads the empty resource dictionary markup declared in Generic.xaml.
    ''' </summary>
    Public Sub New()
        ' 이 페이지의 생성자는 XAML 파일에서 이 페이지로 리소스를 로드할 때 생성됩니다.
        InitializeComponent()
    End Sub

End Class
