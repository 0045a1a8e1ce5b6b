''' <summary>
''' Exception for INI failures, carrying a message and optionally the inner exception.
''' </summary>
Public Class IniException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As System.Exception)
        MyBase.New(message, inner)
    End Sub
End Class
