''' <summary>
''' Shared helpers that the maker's programs import as melralin.solutions.globals: conversions of
''' database values that may be DBNull, and the time offset handed to dbo.offsetdate.
''' </summary>
Namespace Global.melralin.solutions.globals

    Public Module Globals

        ''' <summary>
        ''' Whole hours handed to dbo.offsetdate; 0 unless the host sets it.
        ''' </summary>
        Public gTimeOffset As Integer = 0

        Public Function sNullToEmpty(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then
                Return ""
            End If
            Return value.ToString
        End Function

        Public Function intNullToEmpty(ByVal value As Object) As Integer
            If value Is Nothing OrElse IsDBNull(value) Then
                Return 0
            End If
            Return CInt(value)
        End Function

        Public Function dtNullToEmpty(ByVal value As Object) As Date
            If value Is Nothing OrElse IsDBNull(value) Then
                Return Nothing
            End If
            Return CDate(value)
        End Function

    End Module

End Namespace
