''' <summary>
''' Supplies the current UTC instant as a DateTime with Unspecified kind.
''' </summary>
Public Module HelperFunctions
    Function UtcNowForDBInsert() As DateTime
        Return New DateTime(DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
    End Function
End Module
