Namespace Global.Funcion
    ''' <summary>
    ''' Declares no members, so an instance has no state or behavior of its own.
    ''' </summary>
    Public Class Funcion
    End Class
End Namespace
