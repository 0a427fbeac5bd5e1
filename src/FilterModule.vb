''' <summary>
''' Groups one filter's ID, type code, name, save date, WHERE clause and description texts into a
''' value type.
''' </summary>
Module FilterModule

    Public Structure FilterType
        Public FilterID As String
        Public FilterType As Char
        Public FilterName As String
        Public LastSavedDate As Date
        Public FilterWHEREClause, FilterDescription, FilterDescriptionTextOnly As String
    End Structure

End Module
