Imports System.Windows.Controls

Namespace SQLServer.SourceControl
''' <summary>
''' Interaction logic for WorkPage.xaml
''' </summary>
Partial Public Class WorkPage
    Inherits Page

End Class
End Namespace
