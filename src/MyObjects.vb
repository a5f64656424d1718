Namespace Global.PelvaVel.MyObjects

    Public Class CustomException
        Inherits Exception
        Sub New(ByVal MSG As String)
            MyBase.New(MSG)
        End Sub
        ''' <summary>
        ''' EX becomes InnerException, so the underlying error travels with the new message.
        ''' </summary>
        Sub New(ByVal MSG As String, ByVal EX As Exception)
            MyBase.New(MSG, EX)
        End Sub
    End Class

End Namespace
