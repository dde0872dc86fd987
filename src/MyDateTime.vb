Namespace Global.GlobalFunctions
    Public Class MyDateTime
        ' The current date and time as an SQL literal, e.g. { ts '2026-12-16 09:30:00' }.
        ReadOnly Property CurrentDateTime As String
            Get
                Return "{ ts '" & Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' }"
            End Get
        End Property
    End Class
End Namespace
