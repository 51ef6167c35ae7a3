''' <summary>
''' Kriitiline viga: katkestab kontrolli, Main lõpetab väljumiskoodiga -1.
''' </summary>
Public Class ABException
    Inherits Exception

    Public Sub New(Message As String)
        MyBase.New(Message)
    End Sub
End Class
