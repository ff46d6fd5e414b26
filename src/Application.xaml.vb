''' <summary>
''' The WPF application. Application.xaml opens MainWindow and holds the resources that the
''' windows look up.
''' </summary>
Class Application
End Class
