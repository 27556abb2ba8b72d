Namespace Wpf
Partial Friend Class ProjectWindow

End Class
End Namespace
