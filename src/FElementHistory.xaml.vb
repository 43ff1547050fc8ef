Imports System.Windows

''' <summary>
''' Interaction logic for FElementHistory.xaml
''' </summary>
Partial Public Class FElementHistory
    Inherits Window


End Class
