Namespace Global.PelvaVel.myTools

    Public Class DataTools
        ''' <summary>
        ''' NullToVal stands in for a DBNull or Nothing value; any other value is returned as it is.
        ''' </summary>
        Public Shared Function NullFilter(ByVal Val As Object, ByVal NullToVal As Object) As Object
            If Val Is Nothing OrElse IsDBNull(Val) Then Return NullToVal
            Return Val
        End Function
    End Class

End Namespace
