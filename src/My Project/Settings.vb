Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Points the application-scoped setting conexion at the given connection string for the
        ''' rest of the run.
        ''' </summary>
        Public WriteOnly Property ChangeConnectionString() As String
            Set(value As String)
                Me("conexion") = value
            End Set
        End Property

    End Class
End Namespace
